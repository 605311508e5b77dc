Imports TorriTra.Encryption

Public Class EncryptionTests

    <Fact>
    Public Sub SymmetricEncodingsRoundTripAndDependOnTheKey()
        Dim des As New DesEncryption("keykey")
        Dim tdes As New TripleDesEncryption("salt-1")
        ' Encode and Decode must round-trip a card-number-like string and a plain phrase.
        ' Ciphertext from a different key must differ, and decoding "" must return "".
        Assert.Equal("4111111111111111", tdes.Decode(tdes.Encode("4111111111111111")))
        Assert.Equal("secret value", des.Decode(des.Encode("secret value")))
        Assert.NotEqual(tdes.Encode("4111111111111111"), New TripleDesEncryption("salt-2").Encode("4111111111111111"))
        Assert.Equal("", des.Decode(""))
    End Sub

End Class
