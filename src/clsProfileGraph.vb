Imports System.Drawing
Imports System.Drawing.Drawing2D

''' <summary>
''' Builds a depth-of-cover chart from a line-per-record survey file: RD8K records give depth
''' readings, PIPE records give the route. Each record is read with ExtractJSONfield.
''' </summary>
Public Class clsProfileGraph

    'user defined sizes and values
    Private xMargin As Integer = 150
    Private yMargin As Integer = 50
    Private yLines As Integer = 26

    'fixed sizes
    Private PipeSize As Integer = 32

    'derived sizes
    Private iGraphAreaX As Integer
    Private iGraphAreaY As Integer

    Private pixBottomAxis As Integer 'pixel value of bottom axis

    'used to normalize chainage
    Private _dptAlignment As New List(Of dPT3d)

    'class for holding chainage and JSON data
    Private Class RDdataClass
        Public dDistFromFirstPoint As Double 'used for normalization / sorting of distances
        Public sJSN As String
    End Class

    Private _RDData As New List(Of RDdataClass)

#Region "Chainage calculations"
    'load all data
    Private Function LoadAlignment(ByVal sJFL As String) As Boolean
        _RDData.Clear()
        _dptAlignment.Clear()

        Dim FirstPoint As New dPT3d(0, 0, 0)

        Dim srJFL As New IO.StreamReader(sJFL)
        Dim sLine As String
        Do
            sLine = srJFL.ReadLine
            If sLine Is Nothing Then Exit Do

            Dim sClass As String = ExtractJSONfield("_CLASS", sLine).ToUpper
            Dim sGEOM As String = ExtractJSONfield("_GEOM", sLine)
            If sClass = "RD8K" Then
                'make a knt class and add it to the list
                Dim dptGeom As New dPT3d(sGEOM)

                ' X of 0 marks the origin as unset, so the first RD8K point becomes the
                ' origin. Later distances are straight-line XY distances from it.
                If FirstPoint.X = 0 Then FirstPoint.clone(dptGeom)

                Dim clsRD As New RDdataClass
                'find the distance up the line using only x and y
                clsRD.dDistFromFirstPoint = GetDist(FirstPoint.X, FirstPoint.Y, dptGeom.X, dptGeom.Y)
                clsRD.sJSN = sLine

                _RDData.Add(clsRD)
            ElseIf sClass.StartsWith("PIPE") Then
                'clone the alignment here quick to the master list
                WKTtoPTS(sGEOM, _dptAlignment)
            End If
        Loop
        srJFL.Close()

        ' A PIPE geometry in the file is used as the route as-is, and the RD8K points are not
        ' sorted. Only when there is no PIPE record are the RD8K points, ordered by distance
        ' from the origin, used as the route.
        If _dptAlignment.Count > 0 Then
            'done already - so just return true
            Return True
        Else
            'sort the list first
            _RDData = (From x In _RDData Order By x.dDistFromFirstPoint).ToList

            'clone the alignment here quick to the master list
            For Each knt As RDdataClass In _RDData
                Dim sGEOM As String = ExtractJSONfield("_GEOM", knt.sJSN)
                Dim dPT As New dPT3d(sGEOM)
                _dptAlignment.Add(dPT)
            Next

            Return _dptAlignment.Count > 0
        End If
    End Function


    'returns a list of RD distance and chainage. The RD chainages need not be sequential
    Private Function LoadChnDepth(ByVal sJFL As String) As List(Of dPT3d)
        'returns a list of chainage and depth in metres
        LoadAlignment(sJFL)

        Dim chnDepth As New List(Of dPT3d)

        Dim srJFL As New IO.StreamReader(sJFL)
        _RDData.Clear()

        Dim sLine As String
        Do
            sLine = srJFL.ReadLine
            If sLine Is Nothing Then Exit Do

            Dim sClass As String = ExtractJSONfield("_CLASS", sLine).ToUpper
            If sClass = "RD8K" Then
                Dim sGEOM As String = ExtractJSONfield("_GEOM", sLine)
                'make a knt class and add it to the list
                Dim dptGeom As New dPT3d(sGEOM)

                'add the new dPT3d to the list
                Dim clsRD As New RDdataClass
                Dim dDistFromFirstPoint, dChainage As Double
                dDistFromFirstPoint = 0
                dChainage = 0

                ' This pass replaces the straight-line distance with chainage measured along
                ' _dptAlignment. LoadAlignment must have filled _dptAlignment first.
                CalcChainageDownLine(_dptAlignment, dptGeom, dDistFromFirstPoint, dChainage)

                'find the distance up the line using only x and y
                clsRD.dDistFromFirstPoint = dDistFromFirstPoint
                clsRD.sJSN = sLine

                _RDData.Add(clsRD)
            End If
        Loop
        srJFL.Close()

        'sort the list first
        _RDData = (From x In _RDData Order By x.dDistFromFirstPoint).ToList

        'write back to the dptAlignment - normalized already
        For Each knt As RDdataClass In _RDData
            Dim sGEOM As String = ExtractJSONfield("_GEOM", knt.sJSN)
            Dim dptGeom As New dPT3d(sGEOM)
            _dptAlignment.Add(dptGeom)

            Dim sDep As String = ExtractJSONfield("Depth", knt.sJSN)
            ' Readings with no Depth field are left off the plot.
            If sDep <> "" Then
                Dim dDep As Double = ToDouble(sDep)
                ' Depths are capped at 1.3 m. This matches dMaxDepth in ChnToPix and the top
                ' grid line (26 × 50 mm = 1300 mm), which is labelled with ">".
                If dDep > 1.3 Then dDep = 1.3
                chnDepth.Add(New dPT3d(knt.dDistFromFirstPoint, dDep, 0))
            End If
        Next
        Return chnDepth
    End Function
    Private Function ChnToPix(ByVal chndep As List(Of dPT3d)) As List(Of Point)
        Dim ptResults As New List(Of Point)

        ' Needs a non-empty list sorted by chainage. If every reading has the same chainage,
        ' dChainRange is zero and fraction divides by zero.
        Dim dChainOffset As Double = chndep.First.X
        Dim dChainRange As Double = chndep.Last.X - chndep.First.X


        Dim dMaxDepth As Double = 1.3
        Dim dMeterToPixelY As Double = iGraphAreaY / dMaxDepth

        Dim padding As Integer = 20
        Dim xStart As Integer = xMargin + padding
        Dim widthx As Integer = iGraphAreaX - padding * 2


        For Each dPT In chndep

            'now convert each chainage / depth to a point on screen
            Dim pt As New Point

            ' Example: chainage 150 in a range of 100–300 with widthx 600 gives fraction 0.25,
            ' so X = xStart + 150.
            Dim fraction As Double = (dPT.X - dChainOffset) / dChainRange
            pt.X = xStart + (fraction * widthx)

            If dPT.Y > dMaxDepth Then dPT.Y = dMaxDepth
            Dim fractionY As Double = dPT.Y / dMaxDepth
            ' Depth 0 (top of pipe) sits on the bottom axis and 1.3 m sits iGraphAreaY above
            ' it. Example: 0.65 m with iGraphAreaY 500 is drawn 250 px above the axis.
            pt.Y = pixBottomAxis - (fractionY * iGraphAreaY)

            ptResults.Add(pt)
        Next

        Return ptResults
    End Function

#End Region

    Public Function GenProfile(ByVal sJFL As String, ByVal sJPG As String,
                               ByVal xSize As Integer, ByVal ySize As Integer) As Boolean


        If DeleteFile(sJPG) = False Then Return False

        Dim bmp As New Bitmap(xSize, ySize, Imaging.PixelFormat.Format24bppRgb)
        Dim g As Graphics = Graphics.FromImage(bmp)
        g.Clear(Color.White)
        g.SmoothingMode = SmoothingMode.AntiAlias

        ' pixBottomAxis, iGraphAreaX and iGraphAreaY must be set before ChnToPix runs, because
        ' it reads them.
        pixBottomAxis = ySize - yMargin

        'define a pen now
        Dim yInc As Double = (ySize - yMargin * 2) / yLines

        Dim pnLineColor As New Pen(Color.Black, 1)

        Dim xStart, xEnd As Integer
        xStart = xMargin
        xEnd = xSize - xMargin

        iGraphAreaX = xEnd - xStart
        iGraphAreaY = ySize - yMargin * 2

        Dim fnt As New Font("Ariel", 10, FontStyle.Regular, GraphicsUnit.Pixel, 0)

        Dim sFormatnear As New StringFormat
        sFormatnear.Alignment = StringAlignment.Near
        sFormatnear.LineAlignment = StringAlignment.Center

        Dim sFormatfar As New StringFormat
        sFormatfar.Alignment = StringAlignment.Far
        sFormatfar.LineAlignment = StringAlignment.Center

        For iLine As Integer = 0 To yLines

            If iLine < 12 Then
                pnLineColor.Color = Color.Red
            ElseIf iLine < 19 Then
                pnLineColor.Color = Color.Yellow
            Else
                pnLineColor.Color = Color.Lime
            End If

            Dim yloc As Integer = pixBottomAxis - (iLine * yInc)
            g.DrawLine(pnLineColor, xStart, yloc, xEnd, yloc)

            Dim dist As Integer = iLine * 50 'millimetres
            Dim sDist As String = dist.ToString + "mm"
            If iLine = 0 Then sDist = "Top of Pipe - 0mm"
            If iLine = yLines Then sDist = ">" + sDist

            ' Labels go on even lines only (every 100 mm), on both sides of the chart.
            If isOdd(iLine) = False Then
                g.DrawString(sDist, fnt, Brushes.Black, xEnd + 4, yloc, sFormatnear)
                g.DrawString(sDist, fnt, Brushes.Black, xStart - 4, yloc, sFormatfar)
            End If

        Next

        ' The pipe drawing sits 4 px below the zero-depth axis.
        Dim yPipeTop As Integer = pixBottomAxis + 4

        Dim pnPipeEnd As New Pen(Color.DarkKhaki, 4)

        'draw the pipe
        g.FillRectangle(New SolidBrush(Color.DarkKhaki),
                        New Rectangle(xStart + PipeSize / 2, yPipeTop, iGraphAreaX - PipeSize, PipeSize))

        g.FillEllipse(New SolidBrush(Color.Black), New Rectangle(xStart, yPipeTop, PipeSize, PipeSize))
        g.DrawEllipse(pnPipeEnd, New Rectangle(xStart, yPipeTop, PipeSize, PipeSize))

        g.FillEllipse(New SolidBrush(Color.Black), New Rectangle(xEnd - PipeSize, yPipeTop, PipeSize, PipeSize))
        g.DrawEllipse(pnPipeEnd, New Rectangle(xEnd - PipeSize, yPipeTop, PipeSize, PipeSize))

        'load the chainage - depth list - wont need this in the database graph
        Dim chnlist As List(Of dPT3d) = LoadChnDepth(sJFL)
        ' No chart without depths at two chainages at least.
        If chnlist.Count = 0 OrElse chnlist.First.X = chnlist.Last.X Then g.Dispose() : bmp.Dispose() : Return False

        'now draw the graph
        Dim chnpix As List(Of Point) = ChnToPix(chnlist)

        Dim fnt1 As New Font("Ariel", 14, FontStyle.Regular, GraphicsUnit.Pixel, 0)

        Dim sFormatcent As New StringFormat
        sFormatcent.Alignment = StringAlignment.Center
        sFormatcent.LineAlignment = StringAlignment.Center
        Dim sTitle As String = "Gas Pipeline (" +
            chnlist.First.X.ToString("0") + " - " + chnlist.Last.X.ToString("0") + "m)"

        g.DrawString(sTitle, fnt1, Brushes.Black,
                     xStart + iGraphAreaX / 2, yPipeTop + PipeSize / 2, sFormatcent)

        'add two new points to make a polygon
        Dim chnFill As New List(Of Point)
        ' The polygon runs up to the image top (y 0). The white fill therefore hides the bands
        ' above the profile, leaving colour only between the axis and the depth line. The
        ' bands must be drawn before this fill.
        chnFill.Add(New Point(chnpix.First.X, 0))
        For Each dpt In chnpix
            chnFill.Add(dpt)
        Next
        chnFill.Add(New Point(chnpix.Last.X, 0))

        'fill in the background
        g.FillPolygon(New SolidBrush(Color.White), chnFill.ToArray)

        Dim pnPipe As New Pen(Color.Brown, 4)
        g.DrawLines(pnPipe, chnpix.ToArray)

        g.Dispose()
        pnLineColor.Dispose() : pnPipeEnd.Dispose() : pnPipe.Dispose() : fnt.Dispose() : fnt1.Dispose()
        ' With no format given, Image.Save does not pick the encoder from the file extension.
        ' GDI+ under Mono takes the name as it is: the full path turns backslashes into separators.
        bmp.Save(IO.Path.GetFullPath(sJPG))
        bmp.Dispose()
        Return True
    End Function

End Class
