Imports System.IO

''' <summary>
''' Finds the nearest postcode to a point from the postcode CSV files of a folder, laid out as the
''' Ordnance Survey's open postcode points: "postcode",quality,easting,northing,...
''' </summary>
Public Class clsPostCodeFinder

    Private Class PostCodePoint
        Public sPostCode As String
        Public dX As Double
        Public dY As Double
    End Class

    Private _myPoints As New List(Of PostCodePoint)

    Public Sub New(sFolder As String)
        For Each sFile In Directory.GetFiles(sFolder, "*.csv")
            For Each sLine In File.ReadLines(sFile)
                Dim sCode As String = getCSVField(0, sLine, ",").Trim(""""c)
                If sCode = "" Then Continue For
                _myPoints.Add(New PostCodePoint With {.sPostCode = sCode, .dX = getCSVFieldN(2, sLine, ","), .dY = getCSVFieldN(3, sLine, ",")})
            Next
        Next
    End Sub

    ''' <summary>The postcode of the nearest point; "" when there is none.</summary>
    Public Function FindPostCode(dX As Double, dY As Double) As String
        If _myPoints.Count = 0 Then Return ""
        Return _myPoints.OrderBy(Function(p) GetDist(dX, dY, p.dX, p.dY)).First.sPostCode
    End Function

End Class
