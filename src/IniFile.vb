''' <summary>
''' Reads and writes keys of an ini file: "[section]" lines, each followed by its "key=value"
''' lines. The path may use backslashes, as the host's paths do; they are taken as the folder
''' separator of the system it runs on.
''' </summary>
Public Class IniFile
    Dim _Path As String

    Public Sub New(ByVal path As String)
        _Path = path.Replace("\"c, IO.Path.DirectorySeparatorChar)
    End Sub

    ''' <summary>
    ''' The key's value, or "" when the file, the section or the key is missing.
    ''' </summary>
    Public Function Read(ByVal key As String, ByVal section As String) As String
        Dim lines = Lineas()
        Dim pos As Integer = BuscaClave(lines, key, section)
        If pos < 0 Then Return ""
        Return lines(pos).Substring(lines(pos).IndexOf("="c) + 1).Trim()
    End Function

    ''' <summary>
    ''' Sets the key in the section, adding the file, the section or the key where needed and
    ''' keeping the rest of the file as it was.
    ''' </summary>
    Public Sub Write(ByVal key As String, ByVal value As String, ByVal section As String)
        Dim lines = Lineas()
        Dim pos As Integer = BuscaClave(lines, key, section)
        If pos >= 0 Then
            lines(pos) = key & "=" & value
        Else
            Dim inicio As Integer = lines.FindIndex(Function(l) EsSeccion(l, section))
            If inicio < 0 Then
                lines.Add("[" & section & "]")
                lines.Add(key & "=" & value)
            Else
                ' After the section's last line, before the next section
                Dim fin As Integer = lines.FindIndex(inicio + 1, Function(l) l.Trim().StartsWith("["))
                If fin < 0 Then fin = lines.Count
                lines.Insert(fin, key & "=" & value)
            End If
        End If
        IO.File.WriteAllLines(_Path, lines)
    End Sub

    Private Function Lineas() As List(Of String)
        If Not IO.File.Exists(_Path) Then Return New List(Of String)
        Return IO.File.ReadAllLines(_Path).ToList()
    End Function

    Private Shared Function EsSeccion(ByVal line As String, ByVal section As String) As Boolean
        Return String.Equals(line.Trim(), "[" & section & "]", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The index of the key's line within the section, or -1.
    ''' </summary>
    Private Shared Function BuscaClave(ByVal lines As List(Of String), ByVal key As String, ByVal section As String) As Integer
        Dim enSeccion As Boolean = False
        For i = 0 To lines.Count - 1
            Dim l As String = lines(i).Trim()
            If l.StartsWith("[") Then
                enSeccion = EsSeccion(l, section)
            ElseIf enSeccion AndAlso l.Contains("=") AndAlso _
                   String.Equals(l.Substring(0, l.IndexOf("="c)).Trim(), key, StringComparison.OrdinalIgnoreCase) Then
                Return i
            End If
        Next
        Return -1
    End Function
End Class
