''' <summary>
''' One-way salted hash, used for passwords: the same text and salt always give the same string.
''' </summary>
Public Class MD5Encryption

    Public Function Encode(ByVal text As String, ByVal salt As String) As String
        Using md5 As MD5 = MD5.Create()
            Return Convert.ToBase64String(md5.ComputeHash(Encoding.UTF8.GetBytes(salt & text)))
        End Using
    End Function

End Class
