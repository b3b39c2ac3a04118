''' <summary>
''' Reads and writes one key of an ini file made of [Section] lines and Key=Value lines. A missing
''' file, section or key reads as "".
''' </summary>
Public Class i68IniFile
    Public FileName As String
    Public SectionName As String
    Public KeyName As String

    Sub New(ByVal iniFileName As String)
        FileName = iniFileName
    End Sub

    Public Function ReadKey() As String
        Dim lines = ReadLines()
        Dim keyLine = FindKey(lines)
        If keyLine < 0 Then Return ""
        ' The value is everything after the first "=", trimmed: "Language = 2" reads as "2", and
        ' "a=b=c" reads as "b=c".
        Return lines(keyLine).Substring(lines(keyLine).IndexOf("="c) + 1).Trim()
    End Function

    Public Sub WriteKey(ByVal value As String)
        Dim lines = ReadLines()
        Dim keyLine = FindKey(lines)
        If keyLine >= 0 Then
            ' The whole line is rewritten as KeyName=value, so any spacing the line had around "="
            ' is lost.
            lines(keyLine) = KeyName & "=" & value
        Else
            ' A missing section is added at the end of the file. The key is then inserted right
            ' below the section header, so it always lands inside its section.
            If FindSection(lines) < 0 Then lines.Add("[" & SectionName & "]")
            lines.Insert(FindSection(lines) + 1, KeyName & "=" & value)
        End If
        File.WriteAllLines(FileName, lines)
    End Sub

    Private Function ReadLines() As List(Of String)
        If File.Exists(FileName) Then Return File.ReadAllLines(FileName).ToList()
        Return New List(Of String)
    End Function

    Private Function FindSection(ByVal lines As List(Of String)) As Integer
        ' The match ignores case and surrounding spaces. With duplicate sections, only the first
        ' is used.
        Return lines.FindIndex(Function(line) line.Trim().Equals("[" & SectionName & "]", StringComparison.OrdinalIgnoreCase))
    End Function

    Private Function FindKey(ByVal lines As List(Of String)) As Integer
        Dim sectionLine = FindSection(lines)
        If sectionLine < 0 Then Return -1
        For keyLine = sectionLine + 1 To lines.Count - 1
            ' The search stops at the next header, so a key of the same name in a later section is
            ' never matched.
            If lines(keyLine).Trim().StartsWith("[") Then Exit For
            ' The Contains check rejects a line without "=" whose whole text equals the key. With
            ' duplicate keys, the first one wins.
            If lines(keyLine).Split("="c)(0).Trim().Equals(KeyName, StringComparison.OrdinalIgnoreCase) AndAlso lines(keyLine).Contains("=") Then Return keyLine
        Next
        Return -1
    End Function
End Class
