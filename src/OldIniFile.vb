Namespace Files
    ''' <summary>
    ''' Reads a classic INI file, as it is when made: [Section] headers, key=value lines, lines that
    ''' start with ";" left out. Sections and keys match without regard to case; values are trimmed.
    ''' </summary>
    Public Class OldIniFile
        Private ReadOnly sections As New Dictionary(Of String, List(Of KeyValuePair(Of String, String)))(StringComparer.OrdinalIgnoreCase)

        Public Sub New(ByVal fileName As String)
            Dim section As List(Of KeyValuePair(Of String, String)) = Nothing
            For Each rawLine As String In IO.File.ReadAllLines(fileName)
                Dim line As String = rawLine.Trim()
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    Dim name As String = line.Substring(1, line.Length - 2).Trim()
                    If Not sections.TryGetValue(name, section) Then
                        section = New List(Of KeyValuePair(Of String, String))
                        sections.Add(name, section)
                    End If
                ElseIf section IsNot Nothing AndAlso Not line.StartsWith(";") AndAlso line.Contains("=") Then
                    Dim equals As Integer = line.IndexOf("=")
                    section.Add(New KeyValuePair(Of String, String)(line.Substring(0, equals).Trim(), line.Substring(equals + 1).Trim()))
                End If
            Next
        End Sub

        ''' <summary>The section's keys in file order; an empty list where the section is missing.</summary>
        Public Function GetSectionKeys(ByVal section As String) As ArrayList
            Dim keys As New ArrayList
            If sections.ContainsKey(section) Then
                For Each pair In sections(section)
                    keys.Add(pair.Key)
                Next
            End If
            Return keys
        End Function

        ''' <summary>The key's value; an empty string where the section or the key is missing.</summary>
        Public Function GetKeyValue(ByVal section As String, ByVal key As String) As String
            If sections.ContainsKey(section) Then
                For Each pair In sections(section)
                    If String.Equals(pair.Key, key, StringComparison.OrdinalIgnoreCase) Then Return pair.Value
                Next
            End If
            Return String.Empty
        End Function
    End Class
End Namespace
