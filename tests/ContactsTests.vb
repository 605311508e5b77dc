Imports TorriTra.IXNOTRO.Core
Imports TorriTra.IXNOTRO.Core.Contacts

Public Class ContactsTests

    ''' <summary>
    ''' Returns a new, fully filled address on each call, so a test can change one copy (as the city
    ''' below) without touching another.
    ''' </summary>
    Private Shared Function SampleAddress() As Address
        Dim a As New Address
        a.FirstName = "Ann"
        a.LastName = "Lee"
        a.StreetLine1 = "1 Main St"
        a.City = "Springfield"
        a.StateCode = "12"
        a.PostalCode = "62701"
        a.CountryCode = "US"
        a.PhoneNumber = "555-0100"
        Return a
    End Function

    <Fact>
    Public Sub AddressAndAddressBookRoundTripThroughXml()
        Dim a As Address = SampleAddress()
        Dim back As New Address
        ' FromXml reports success as a Boolean. The round trip is checked with AreAddressesEqual,
        ' because back is a separate object.
        Assert.True(back.FromXml(a.ToXml()))
        Assert.True(ContactServices.Addresses.AreAddressesEqual(a, back))
        Assert.Equal("1 Main St", back.StreetLine1)

        Dim book As New AddressCollection
        book.Add(a)
        Dim other As Address = SampleAddress()
        other.City = "Shelbyville"
        book.Add(other)
        Dim bookBack As New AddressCollection
        Assert.True(bookBack.FromXml(book.ToXml()))
        Assert.Equal(2, bookBack.Count)
        ' Index 1 is the second address added, so the collection keeps the order in which
        ' addresses were added through the XML round trip.
        Assert.Equal("Shelbyville", bookBack(1).City)
        ' An XML document with an unexpected root makes FromXml return False rather than throw.
        Assert.False(New Address().FromXml("<Other/>"))
    End Sub

End Class
