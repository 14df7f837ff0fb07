''' <summary>
''' Base64 over UTF-8 text, as the plug-in's ini file keeps the catalogue password.
''' </summary>
Public Class Encoder
    Public Shared Function Base64Encode(ByVal text As String) As String
        Return Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(text))
    End Function

    Public Shared Function Base64Decode(ByVal text As String) As String
        Return System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(text))
    End Function
End Class
