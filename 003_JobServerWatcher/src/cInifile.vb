Imports System.IO

Public Class cInifile

    ' Returns the value of Key in [Section] of the ini file, "" where the file, the section or the key is missing.
    Public Function INIRead(ByVal IniFile As String, ByVal Section As String, ByVal Key As String) As String
        Dim Line As String
        Dim InSection As Boolean
        If Not File.Exists(IniFile) Then Return ""
        For Each Line In File.ReadAllLines(IniFile)
            Line = Line.Trim()
            If Line.StartsWith("[") Then
                InSection = String.Compare(Line.Trim("["c, "]"c), Section, True) = 0
            ElseIf InSection And Line.Contains("=") Then
                If String.Compare(Line.Substring(0, Line.IndexOf("=")).Trim(), Key, True) = 0 Then
                    Return Line.Substring(Line.IndexOf("=") + 1).Trim()
                End If
            End If
        Next
        Return ""
    End Function

End Class
