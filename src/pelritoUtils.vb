Imports System.Globalization
Imports System.IO

''' <summary>
''' Folders of the Daldarix data folder, settings files, file helpers, and the reading of job file
''' lines (one JSON object a line, every value a string).
''' </summary>
Public Module pelritoUtils

    ''' <summary>
    ''' Shared by ToDate and StandardDate with time, so text from StandardDate(d, True) parses back
    ''' through ToDate.
    ''' </summary>
    Private Const DateFormat As String = "yyyy-MM-dd HH:mm:ss"

#Region "Folders"
    Public Function GetMyDaldarixFolder() As String
        Return Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\Daldarix"
    End Function

    Public Function GetMyDaldarixFormsFolder() As String
        Return GetMyDaldarixFolder() & "\Forms"
    End Function

    Public Function GetMyDaldarixDesktopDataFolder() As String
        Return GetMyDaldarixFolder() & "\Desktop\Data"
    End Function

    Public Function GetMyDaldarixDesktopImageLibraryFolder() As String
        Return GetMyDaldarixFolder() & "\Desktop\ImageLibrary"
    End Function

    Public Function GetTempFolder() As String
        ' Only Temp is created here; CreateDirectory does nothing when the folder exists, so
        ' repeated calls are harmless.
        Dim sFolder As String = GetMyDaldarixFolder() & "\Temp"
        Directory.CreateDirectory(sFolder)
        Return sFolder
    End Function
#End Region

#Region "Settings"
    ''' <summary>The value after KEY= in a KEY=VALUE file; "" when the file or the key is missing.
    ''' iLine -1 reads every line, else only that line.</summary>
    Public Function GetSetting(sKey As String, sFile As String, iLine As Integer) As String
        If Not File.Exists(sFile) Then Return ""
        Dim sLines() As String = File.ReadAllLines(sFile)
        ' With iLine 2 only the third line is searched; an iLine past the end leaves no line and
        ' gives "".
        If iLine >= 0 Then sLines = sLines.Skip(iLine).Take(1).ToArray
        For Each sLine In sLines
            ' The first match wins and the match is case-sensitive; the value is everything after
            ' the first '=', so PATH=a=b gives a=b, and key AB misses the line ABC=1.
            If sLine.StartsWith(sKey & "=") Then Return sLine.Substring(sKey.Length + 1)
        Next
        Return ""
    End Function

    Public Function GetConfigSetting(sKey As String) As String
        Return GetSetting(sKey, GetMyDaldarixDesktopDataFolder() & "\K-CONFIG.TXT", -1)
    End Function
#End Region

#Region "Files"
    ''' <summary>True when the file is gone afterwards.</summary>
    Public Function DeleteFile(sPath As String) As Boolean
        Try
            If File.Exists(sPath) Then File.Delete(sPath)
        Catch ex As Exception
            ' A failed delete gives False rather than throwing; a file that never existed gives
            ' True.
            Return False
        End Try
        Return Not File.Exists(sPath)
    End Function

    ''' <summary>Deletes the files of a folder whose names match the pattern, in any case.</summary>
    Public Sub DeleteFiles(sFolder As String, sPattern As String)
        If Not Directory.Exists(sFolder) Then Exit Sub
        For Each sFile In Directory.GetFiles(sFolder)
            ' Upper-casing both sides makes Like case-insensitive, so *.jpg matches A.JPG; a file
            ' that fails to delete is skipped and the loop goes on.
            If Path.GetFileName(sFile).ToUpper Like sPattern.ToUpper Then DeleteFile(sFile)
        Next
    End Sub

    Public Sub CopyFile(sFrom As String, sTo As String)
        File.Copy(sFrom, sTo, True)
    End Sub

    Public Sub WriteCompleteFile(sPath As String, sText As String)
        Directory.CreateDirectory(Path.GetDirectoryName(sPath))
        File.WriteAllText(sPath, sText)
    End Sub

    Public Function ReadAllLines(sPath As String) As List(Of String)
        Return File.ReadAllLines(sPath).ToList
    End Function
#End Region

#Region "JSON lines"
    ''' <summary>The "name":"value" pairs of a line, in order.</summary>
    Private Function ReadJSONPairs(sLine As String) As List(Of KeyValuePair(Of String, String))
        Dim pairs As New List(Of KeyValuePair(Of String, String))
        Dim sKey As String = Nothing
        Dim i As Integer = 0
        While i < sLine.Length
            If sLine(i) = """"c Then
                Dim sb As New Text.StringBuilder
                i += 1
                While i < sLine.Length AndAlso sLine(i) <> """"c
                    ' A backslash makes the next character literal: \" does not end the string, \\
                    ' gives one backslash, and \n gives the letter n.
                    If sLine(i) = "\"c AndAlso i + 1 < sLine.Length Then i += 1
                    sb.Append(sLine(i))
                    i += 1
                End While
                If sKey Is Nothing Then
                    sKey = sb.ToString
                Else
                    pairs.Add(New KeyValuePair(Of String, String)(sKey, sb.ToString))
                    sKey = Nothing
                End If
            ElseIf sLine(i) = ","c Then
                ' The reset stops unquoted values from shifting the pairing: in {"a":1,"b":"x"}
                ' the 1 is skipped and only b=x is returned.
                sKey = Nothing
            End If
            ' This steps past a closing quote; commas inside quotes are consumed by the inner loop
            ' and never reset the key.
            i += 1
        End While
        Return pairs
    End Function

    ''' <summary>The value of a field of a job file line; "" when absent.</summary>
    Public Function ExtractJSONfield(sName As String, sLine As String) As String
        For Each pair In ReadJSONPairs(sLine)
            ' The first field of that name wins; an unquoted value (a number, true or null) is
            ' never paired, so it gives "".
            If pair.Key = sName Then Return pair.Value
        Next
        Return ""
    End Function

    Public Function ExtractJSONFieldNames(sLine As String) As List(Of String)
        Return ReadJSONPairs(sLine).Select(Function(p) p.Key).ToList
    End Function
#End Region

#Region "Text"
    Public Function getCSVField(iIndex As Integer, sText As String, sDelimiter As String) As String
        Dim sFields() As String = sText.Split(sDelimiter)
        ' Quotes are not handled: a quoted field keeps its quotes, and a delimiter inside quotes
        ' splits the field.
        If iIndex < 0 OrElse iIndex >= sFields.Length Then Return ""
        Return sFields(iIndex)
    End Function

    Public Function getCSVFieldI(iIndex As Integer, sText As String, sDelimiter As String) As Integer
        ' CInt rounds halves to even: 2.5 gives 2 and 3.5 gives 4.
        Return CInt(ToDouble(getCSVField(iIndex, sText, sDelimiter)))
    End Function

    Public Function getCSVFieldN(iIndex As Integer, sText As String, sDelimiter As String) As Double
        Return ToDouble(getCSVField(iIndex, sText, sDelimiter))
    End Function

    Public Function getCharCount(sText As String, sChar As String) As Integer
        ' Each character is compared with sChar as text, so an sChar longer than one character
        ' matches nothing and gives 0.
        Return sText.Count(Function(c) c = sChar)
    End Function
#End Region

#Region "Numbers and dates"
    ''' <summary>The number in invariant culture; 0 when it is not one.</summary>
    Public Function ToDouble(sValue As String) As Double
        Dim dValue As Double
        ' Float allows a sign, a decimal point and an exponent but no thousands separator: 1.5e3
        ' gives 1500 and 1,000 gives 0. The point is the decimal separator on any machine.
        If Double.TryParse(sValue, NumberStyles.Float, CultureInfo.InvariantCulture, dValue) Then Return dValue
        Return 0
    End Function

    Public Function isOdd(iValue As Integer) As Boolean
        ' -3 Mod 2 is -1, so testing <> 0 rather than = 1 also counts negative odd numbers.
        Return iValue Mod 2 <> 0
    End Function

    Public Function ToDate(sDate As String) As Date
        Dim myDate As Date
        ' Text that is not exactly in DateFormat, including a date without a time, returns
        ' Date.MinValue.
        Date.TryParseExact(sDate, DateFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, myDate)
        Return myDate
    End Function

    Public Function StandardDate(myDate As Date, bWithTime As Boolean) As String
        ' Without time this gives yyyy-MM-dd, which ToDate does not accept.
        Return myDate.ToString(If(bWithTime, DateFormat, "yyyy-MM-dd"), CultureInfo.InvariantCulture)
    End Function

    Public Function ShortReadableDate(myDate As Date) As String
        ' MMM under the invariant culture gives English month abbreviations on any machine.
        Return myDate.ToString("dd-MMM-yyyy", CultureInfo.InvariantCulture)
    End Function
#End Region

End Module
