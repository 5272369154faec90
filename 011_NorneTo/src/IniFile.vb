''' <summary>
''' Reads a settings file of [sections] and key=value lines. A missing file, section or key gives
''' the default.
''' </summary>
Public Class IniFile
    Private ReadOnly FileName As String

    Public Sub New(ByVal iFileName As String)
        FileName = iFileName
    End Sub

    Public Function GetString(ByVal Section As String, ByVal Key As String, ByVal DefaultValue As String) As String
        Dim InSection As Boolean = False
        If Not System.IO.File.Exists(FileName) Then Return DefaultValue
        For Each Line As String In System.IO.File.ReadAllLines(FileName)
            Line = Line.Trim
            If Line.StartsWith("[") Then
                InSection = String.Equals(Line.Trim("["c, "]"c), Section, StringComparison.OrdinalIgnoreCase)
            ElseIf InSection And Line.Contains("=") Then
                If String.Equals(Line.Split("="c)(0).Trim, Key, StringComparison.OrdinalIgnoreCase) Then Return Line.Substring(Line.IndexOf("=") + 1).Trim
            End If
        Next
        Return DefaultValue
    End Function
End Class
