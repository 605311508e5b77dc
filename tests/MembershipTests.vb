Imports TorriTra.IXNOTRO.Core
Imports TorriTra.IXNOTRO.Core.Membership

Public Class MembershipTests

    <Fact>
    Public Sub PasswordsMatchOnlyTheSaltedHash()
        Dim u As New UserAccount
        u.Salt = Guid.NewGuid.ToString
        u.Password = New TorriTra.Encryption.MD5Encryption().Encode("s3cret", u.Salt)
        Assert.True(MembershipServices.DoPasswordsMatch("s3cret", u))
        Assert.False(MembershipServices.DoPasswordsMatch("S3cret", u))
    End Sub

End Class
