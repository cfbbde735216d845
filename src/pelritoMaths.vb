''' <summary>
''' Points read from WKT geometry (POINT (x y z), POINT (x y), LINESTRING (x y z, ...)) and plan
''' distances along a line.
''' </summary>
Public Module pelritoMaths

    Public Class dPT3d
        Public X As Double
        Public Y As Double
        Public Z As Double

        Public Sub New()
        End Sub

        Public Sub New(dX As Double, dY As Double, dZ As Double)
            X = dX
            Y = dY
            Z = dZ
        End Sub

        ''' <summary>The point of a WKT POINT.</summary>
        Public Sub New(sWKT As String)
            Dim myPts As New List(Of dPT3d)
            WKTtoPTS(sWKT, myPts)
            If myPts.Count > 0 Then clone(myPts(0))
        End Sub

        ''' <summary>Copies the other point's X, Y and Z into this one.</summary>
        Public Sub clone(myOther As dPT3d)
            X = myOther.X
            Y = myOther.Y
            Z = myOther.Z
        End Sub
    End Class

    Public Function WKTtoPT(sWKT As String) As dPT3d
        Return New dPT3d(sWKT)
    End Function

    ''' <summary>Appends each vertex of the geometry to the list.</summary>
    Public Sub WKTtoPTS(sWKT As String, myPts As List(Of dPT3d))
        Dim iOpen As Integer = sWKT.IndexOf("(")
        Dim iClose As Integer = sWKT.LastIndexOf(")")
        If iOpen < 0 OrElse iClose < iOpen Then Exit Sub
        For Each sVertex In sWKT.Substring(iOpen + 1, iClose - iOpen - 1).Split(","c)
            Dim sNums() As String = sVertex.Trim.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            If sNums.Length < 2 Then Continue For
            myPts.Add(New dPT3d(ToDouble(sNums(0)), ToDouble(sNums(1)), If(sNums.Length > 2, ToDouble(sNums(2)), 0)))
        Next
    End Sub

    Public Function GetDist(dX1 As Double, dY1 As Double, dX2 As Double, dY2 As Double) As Double
        Return Math.Sqrt((dX2 - dX1) ^ 2 + (dY2 - dY1) ^ 2)
    End Function

    ''' <summary>
    ''' The plan distance along the line from its first vertex to the point of the line nearest myPT;
    ''' dChainage gets the same figure.
    ''' </summary>
    Public Sub CalcChainageDownLine(myLine As List(Of dPT3d), myPT As dPT3d, ByRef dDistFromFirstPoint As Double, ByRef dChainage As Double)
        Dim dBest As Double = Double.MaxValue
        Dim dRun As Double = 0
        dDistFromFirstPoint = 0
        For i As Integer = 0 To myLine.Count - 2
            Dim a As dPT3d = myLine(i)
            Dim b As dPT3d = myLine(i + 1)
            Dim dLen As Double = GetDist(a.X, a.Y, b.X, b.Y)
            Dim t As Double = 0
            If dLen > 0 Then t = Math.Max(0, Math.Min(1, ((myPT.X - a.X) * (b.X - a.X) + (myPT.Y - a.Y) * (b.Y - a.Y)) / (dLen * dLen)))
            Dim dOff As Double = GetDist(myPT.X, myPT.Y, a.X + t * (b.X - a.X), a.Y + t * (b.Y - a.Y))
            If dOff < dBest Then
                dBest = dOff
                dDistFromFirstPoint = dRun + t * dLen
            End If
            dRun += dLen
        Next
        dChainage = dDistFromFirstPoint
    End Sub

End Module
