''' <summary>
''' SHA-256 of a text, as hexadecimal.
''' </summary>
Public Class CSHA256
    Public Function SHA256Str(ByVal Text As String) As String
        Dim Hash() As Byte = System.Security.Cryptography.SHA256.Create().ComputeHash(System.Text.Encoding.UTF8.GetBytes(Text))
        Return BitConverter.ToString(Hash).Replace("-", "")
    End Function
End Class
