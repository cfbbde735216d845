Imports System.IO

''' <summary>
''' Helpers for exporting a job: JSON pairs, the classes a job file holds, and the photos that go
''' into an export folder.
''' </summary>
Public Class ExportHelper

    Public Class ClassSummaryType
        Public sClass As String
    End Class

    Private _sJPGFolder As String = ""

    ''' <summary>"name":"value"</summary>
    Public Shared Function mkJSONpair(sName As String, sValue As String) As String
        Return """" & sName & """:""" & sValue.Replace("\", "\\").Replace("""", "\""") & """"
    End Function

    ''' <summary>Each _CLASS of the job file once, in the order first seen.</summary>
    Public Function ExtractClassList(sJFL As String) As List(Of ClassSummaryType)
        Dim myList As New List(Of ClassSummaryType)
        For Each sLine In File.ReadLines(sJFL)
            Dim sClass As String = ExtractJSONfield("_CLASS", sLine)
            If sClass <> "" AndAlso Not myList.Any(Function(c) c.sClass = sClass) Then
                myList.Add(New ClassSummaryType With {.sClass = sClass})
            End If
        Next
        Return myList
    End Function

    ''' <summary>Keeps the export folder that photos are copied into.</summary>
    Public Sub ReadJPGOptions(sExportFolder As String)
        _sJPGFolder = sExportFolder
    End Sub

    ''' <summary>
    ''' Finds the photo (the path as given, else its file name in the image library), copies it into
    ''' the export folder and returns the copy's path; "" when it is not found.
    ''' </summary>
    Public Function ExpandPathToJPG(sPhoto As String) As String
        Dim sFound As String = sPhoto
        If Not File.Exists(sFound) Then sFound = GetMyDaldarixDesktopImageLibraryFolder() & "\" & Path.GetFileName(sPhoto)
        If Not File.Exists(sFound) Then Return ""
        Dim sCopy As String = _sJPGFolder & "\" & Path.GetFileName(sFound)
        CopyFile(sFound, sCopy)
        Return sCopy
    End Function

End Class
