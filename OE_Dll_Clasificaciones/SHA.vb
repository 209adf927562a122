Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Firma (sig) de las URL de STATS.
''' </summary>
Public Class SHA

    ''' <summary>
    ''' SHA-256 del texto en UTF-8, en hexadecimal y minusculas.
    ''' </summary>
    Public Shared Function GenerateSHA256String(ByVal sTexto As String) As String
        Using sha256 As SHA256 = SHA256.Create()
            Dim sb As New StringBuilder
            For Each b As Byte In sha256.ComputeHash(Encoding.UTF8.GetBytes(sTexto))
                sb.Append(b.ToString("x2"))
            Next
            Return sb.ToString()
        End Using
    End Function

End Class
