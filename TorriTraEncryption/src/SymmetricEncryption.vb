''' <summary>
''' Reversible encryption under a text key: Encode gives Base64 text, Decode gives the clear text back.
''' The key and IV are taken from an MD5 hash of the key text, cut to the algorithm's sizes.
''' </summary>
Public MustInherit Class SymmetricEncryption

    ''' <summary>
    ''' Key text as given. It may be Nothing, and Prepare then hashes the empty string, so Nothing
    ''' and "" derive the same key and IV.
    ''' </summary>
    Private _key As String

    Protected Sub New(ByVal key As String)
        _key = key
    End Sub

    Protected MustOverride Function CreateAlgorithm() As SymmetricAlgorithm

    Public Function Encode(ByVal text As String) As String
        ' Nothing and empty text come back as an empty string without building an algorithm.
        ' Decode does the same, so the two still round-trip.
        If text Is Nothing OrElse text = String.Empty Then Return String.Empty
        Using alg As SymmetricAlgorithm = Prepare()
            Dim data() As Byte = Encoding.UTF8.GetBytes(text)
            Return Convert.ToBase64String(alg.CreateEncryptor().TransformFinalBlock(data, 0, data.Length))
        End Using
    End Function

    Public Function Decode(ByVal text As String) As String
        If text Is Nothing OrElse text = String.Empty Then Return String.Empty
        Using alg As SymmetricAlgorithm = Prepare()
            ' Text that is not Base64 throws FormatException here. Ciphertext made under another
            ' key can fail in TransformFinalBlock with a CryptographicException.
            Dim data() As Byte = Convert.FromBase64String(text)
            Return Encoding.UTF8.GetString(alg.CreateDecryptor().TransformFinalBlock(data, 0, data.Length))
        End Using
    End Function

    ''' <summary>
    ''' Each Encode or Decode call builds and keys a new algorithm object, and the Using block in
    ''' the caller disposes it.
    ''' </summary>
    Private Function Prepare() As SymmetricAlgorithm
        Dim alg As SymmetricAlgorithm = CreateAlgorithm()
        Dim hash() As Byte
        Using md5 As MD5 = MD5.Create()
            hash = md5.ComputeHash(Encoding.UTF8.GetBytes(If(_key, String.Empty)))
        End Using
        ' MD5 gives 16 bytes. For DES, KeySize and BlockSize are both 64 bits, so the key is hash
        ' bytes 0–7 and the IV is bytes 8–15. For the TripleDES subclass the key is all 16 bytes,
        ' and the IV is again bytes 8–15.
        Dim keyBytes(alg.KeySize \ 8 - 1) As Byte
        Dim ivBytes(alg.BlockSize \ 8 - 1) As Byte
        Array.Copy(hash, keyBytes, keyBytes.Length)
        Array.Copy(hash, hash.Length - ivBytes.Length, ivBytes, 0, ivBytes.Length)
        alg.Key = keyBytes
        alg.IV = ivBytes
        Return alg
    End Function

End Class

Public Class DesEncryption
    Inherits SymmetricEncryption

    Public Sub New(ByVal key As String)
        MyBase.New(key)
    End Sub

    Protected Overrides Function CreateAlgorithm() As SymmetricAlgorithm
        Return DES.Create()
    End Function

End Class

Public Class TripleDesEncryption
    Inherits SymmetricEncryption

    Public Sub New(ByVal key As String)
        MyBase.New(key)
    End Sub

    Protected Overrides Function CreateAlgorithm() As SymmetricAlgorithm
        Dim alg As TripleDES = TripleDES.Create()
        ' 128 bits is 16 bytes, all that an MD5 hash supplies. TripleDES's default KeySize of 192
        ' would need 24 key bytes, and the Array.Copy in Prepare would throw.
        alg.KeySize = 128
        Return alg
    End Function

End Class
