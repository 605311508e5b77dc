Imports System.Linq
Imports TorriTra.IXNOTRO.Core
Imports TorriTra.IXNOTRO.Core.Content
Imports TorriTra.IXNOTRO.DataLayer

Public Class ContentTests

    ''' <summary>
    ''' Appends the first 12 hex digits of a new GUID (the "N" format has no hyphens), so
    ''' Unique("Pub") gives "Pub" plus 12 characters and names from separate runs against the shared
    ''' database stay apart.
    ''' </summary>
    Private Shared Function Unique(ByVal prefix As String) As String
        Return prefix & Guid.NewGuid.ToString("N").Substring(0, 12)
    End Function

    ''' <summary>
    ''' Each call builds a new DataFunctions over the configured connection string. The tests call
    ''' it once per statement instead of keeping an instance.
    ''' </summary>
    Private Shared Function Data() As DataFunctions
        Return New DataFunctions(WebAppSettings.ConnectionString)
    End Function

    <Fact>
    Public Sub MailingListsAndTheirMembers()
        Dim pub As String = Unique("Pub")
        Dim priv As String = Unique("Priv")
        ' The second argument sets visibility: pub gets 0 and priv gets 1. That is why
        ' GetPublicLists below contains pubID but not privID.
        Assert.True(ContactServices.MailingLists.CreateNewList(pub, 0))
        Assert.True(ContactServices.MailingLists.CreateNewList(priv, 1))
        Dim lists As DataTable = ContactServices.MailingLists.GetLists()
        ' CreateNewList returns only success, so the new IDs are looked up by name in GetLists.
        ' The unique names make each Select yield exactly one row.
        Dim pubID As Integer = CInt(lists.Select("Name = '" & pub & "'")(0)("ID"))
        Dim privID As Integer = CInt(lists.Select("Name = '" & priv & "'")(0)("ID"))
        Dim publicLists As DataTable = ContactServices.MailingLists.GetPublicLists()
        Assert.Equal(1, publicLists.Select("ID = " & pubID).Length)
        Assert.Empty(publicLists.Select("ID = " & privID))
        ' UpdateList renames priv and sets its flag to 0. The result is read back through
        ' GetListInfo, which takes the ID as a string.
        Assert.True(ContactServices.MailingLists.UpdateList(privID, priv & "x", 0))
        Assert.Equal(priv & "x", ContactServices.MailingLists.GetListInfo(privID.ToString).Rows(0)("Name"))

        Dim a As String = pub & "a@example.com"
        ' A real account is created so that, once it is removed from the list, its address can be
        ' seen in GetNonMembers.
        Dim user As Membership.UserAccount = MembershipServices.CreateUser(Unique("m"), "pw", pub & "b@example.com", "", "")
        Assert.True(ContactServices.MailingLists.AddMember(pubID, a))
        Assert.True(ContactServices.MailingLists.AddMember(pubID, user.Email))
        ' Members are compared as an ordered array, so GetMembers is expected to return addresses
        ' in the order they were added.
        Assert.Equal(New String() {a, user.Email}, ContactServices.MailingLists.GetMembers(pubID).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("EmailAddress"))).ToArray)
        Assert.True(ContactServices.MailingLists.CheckMemberShip(pubID, a))
        Assert.False(ContactServices.MailingLists.CheckMemberShip(privID, a))
        ' While the user belongs to the list, GetNonMembers leaves out their address. After
        ' RemoveMember it appears exactly once.
        Assert.Empty(ContactServices.MailingLists.GetNonMembers(pubID).Select("EmailAddress = '" & user.Email & "'"))
        Assert.True(ContactServices.MailingLists.RemoveMember(pubID, user.Email))
        Assert.Equal(1, ContactServices.MailingLists.GetNonMembers(pubID).Select("EmailAddress = '" & user.Email & "'").Length)
        Assert.False(ContactServices.MailingLists.CheckMemberShip(pubID, user.Email))
        Assert.True(ContactServices.MailingLists.DeleteList(pubID))
        Assert.True(ContactServices.MailingLists.DeleteList(privID))
        ' After DeleteList, GetListInfo returns an empty table instead of failing.
        Assert.Empty(ContactServices.MailingLists.GetListInfo(pubID.ToString).Rows)
        ' The account is deleted only when every assert above has passed, since a failed assert
        ' ends the test.
        MembershipServices.DeleteUser(user.UserName)
    End Sub

    <Fact>
    Public Sub CountriesAndTheirRegions()
        ' Codes from Unique are 13 characters long, unlike the two-letter "US" used below as an
        ' existing country.
        Dim code As String = Unique("X")
        ' The country is saved inactive (third argument False). GetByCode still finds it, but
        ' Country_GetAll leaves it out until Country_Update makes it active.
        Assert.True(Data.Country_Save(code, "Testland", False, "XT"))
        Dim c As Country = ContentServices.Countries.GetByCode(code)
        Assert.Equal("Testland", c.DisplayName)
        Assert.False(c.Active)
        Assert.Empty(Data.Country_GetAll().Select("Code = '" & code & "'"))
        Assert.True(Data.Country_Update(code, "Testland 2", True, "XU"))
        Assert.Equal(1, Data.Country_GetAll().Select("Code = '" & code & "'").Length)
        ' Country_GetActiveAndInactive lists the country whatever its Active flag. Here it is only
        ' checked after activation.
        Assert.Equal(1, Data.Country_GetActiveAndInactive().Select("Code = '" & code & "'").Length)
        ' GetISOCode returns the value passed last to Country_Update ("XU" replacing "XT"). A code
        ' with no country gives "ZZ", and "US" gives "US".
        Assert.Equal("XU", ContentServices.Countries.GetISOCode(code))
        Assert.Equal("ZZ", ContentServices.Countries.GetISOCode(Unique("N")))
        Assert.Equal("US", ContentServices.Countries.GetISOCode("US"))

        Dim r As New Region
        r.Name = "North"
        r.Abbreviation = "NO"
        r.CountryCode = code
        Assert.True(r.Save())
        Dim r2 As New Region
        r2.Name = "South"
        r2.Abbreviation = "SO"
        r2.CountryCode = code
        ' The second region's Save result is not asserted. It exists so that Country_GetRegions
        ' has two rows whose order can be checked.
        r2.Save()
        ' The Region constructor that takes an ID loads the row. After deletion, that constructor
        ' throws ArgumentException, while Load returns False.
        Dim back As New Region(r.ID)
        Assert.Equal("NO", back.Abbreviation)
        back.Name = "Northern"
        Assert.True(back.Update())
        ' {"Northern", "South"} matches both the insertion order and alphabetical order, so either
        ' ordering in Country_GetRegions passes.
        Assert.Equal(New String() {"Northern", "South"}, Data.Country_GetRegions(code).Rows.Cast(Of DataRow).Select(Function(x) CStr(x("Name"))).ToArray)
        ' Country_DeleteRegion takes an Integer, so r.ID is converted with CInt.
        Assert.True(Data.Country_DeleteRegion(CInt(r.ID)))
        Assert.False(New Region().Load(r.ID))
        Assert.Throws(Of ArgumentException)(Function() New Region(r.ID))
        Assert.True(Data.Country_Delete(code))
        ' Once the country is deleted, GetByCode returns Nothing instead of throwing.
        Assert.Null(ContentServices.Countries.GetByCode(code))
    End Sub

    <Fact>
    Public Sub CustomPagesSaveLoadListAndDelete()
        Dim p As New CustomPage
        p.Name = Unique("Page")
        p.MenuName = "About"
        p.Content = "<p>Hello</p>"
        ' The menu flags are integers. ShowInTopMenu is read back as 1, and ShowInBottomMenu is
        ' set only in the update.
        p.ShowInTopMenu = 1
        Assert.True(p.Save())
        Dim back As New CustomPage(p.ID)
        Assert.Equal("<p>Hello</p>", back.Content)
        Assert.Equal(1, back.ShowInTopMenu)
        back.Content = "<p>Bye</p>"
        back.ShowInBottomMenu = 1
        Assert.True(back.Update())
        ' GetAllToDataTable is called on an instance but lists every page, so the row for p.ID is
        ' picked out with a filter.
        Dim row As DataRow = back.GetAllToDataTable().Select("ID = " & p.ID)(0)
        Assert.Equal("<p>Bye</p>", row("Content"))
        Assert.Equal(1, CInt(row("ShowInBottomMenu")))
        Assert.True(back.DeleteCustomPage(p.ID))
        ' Load takes the ID as a string and returns False for a deleted page, while the ID
        ' constructor throws ArgumentException.
        Assert.False(New CustomPage().Load(p.ID.ToString))
        Assert.Throws(Of ArgumentException)(Function() New CustomPage(p.ID))
    End Sub

    <Fact>
    Public Sub PoliciesByTypeFirstInSortOrder()
        Dim first As String = Unique("First")
        ' Sort orders -100 and -99 place these Help policies ahead of others.
        ' GetDescriptionOnlyByType returns the description of the policy with the lowest sort
        ' order, so id (-100) wins first.
        Dim id As Integer = Data.Policies_Save("Help", "second", PolicyTypes.Help, -100)
        Dim id2 As Integer = Data.Policies_Save("Help", first, PolicyTypes.Help, -99)
        Assert.Equal("second", ContentServices.Policies.GetDescriptionOnlyByType(PolicyTypes.Help))
        ' Moving id2 to -101 puts it before id (-100), so its description becomes the one
        ' returned.
        Assert.True(Data.Policies_UpdateSortOrder(id2, -101))
        Assert.Equal(first, ContentServices.Policies.GetDescriptionOnlyByType(PolicyTypes.Help))
        Assert.True(Data.Policies_Update(id2, "Help 2", first & "!"))
        ' Policies_Update changes the name as well as the description. The name is read back with
        ' Policies_Load.
        Assert.Equal("Help 2", Data.Policies_Load(id2).Rows(0)("Name"))
        Assert.Equal(first & "!", ContentServices.Policies.GetDescriptionOnlyByType(PolicyTypes.Help))
        Assert.True(Data.Policies_Delete(id2))
        Assert.True(Data.Policies_Delete(id))
        Assert.NotEqual("second", ContentServices.Policies.GetDescriptionOnlyByType(PolicyTypes.Help))
        ' A PolicyTypes value with no policies, here 12345 cast to the enum, yields String.Empty
        ' rather than Nothing.
        Assert.Equal(String.Empty, ContentServices.Policies.GetDescriptionOnlyByType(CType(12345, PolicyTypes)))
    End Sub

    <Fact>
    Public Sub SiteTermsAreCachedAndKeptInStep()
        ' Every SiteTerms call runs inside one WebRequestScope, which is disposed at End Using.
        ' GetTerm must reflect each create, update and delete at once, so any cached copy has to
        ' follow the changes.
        Using New WebRequestScope()
            Dim term As String = Unique("Term")
            ' A term that does not exist gives Nothing, not an empty string.
            Assert.Null(SiteTerms.GetTerm(term))
            Assert.True(SiteTerms.CreateNewTerm(term, "Hello"))
            Assert.Equal("Hello", SiteTerms.GetTerm(term))
            Assert.True(SiteTerms.UpdateTerm(term, "Welcome"))
            Assert.Equal("Welcome", SiteTerms.GetTerm(term))
            ' AllTerms is read by position: column 1 of the term's row holds its value.
            Assert.Equal("Welcome", SiteTerms.AllTerms.Select("SiteTerm = '" & term & "'")(0)(1))
            Assert.True(SiteTerms.DeleteTerm(term))
            Assert.Null(SiteTerms.GetTerm(term))
            Assert.Empty(SiteTerms.AllTerms.Select("SiteTerm = '" & term & "'"))
        End Using
    End Sub

    <Fact>
    Public Sub HomepageBlocksAndTheirItems()
        ' Random().Next(100000) gives 0 to 99999, so the column is 100 to 100099. This keeps
        ' LoadForColumn limited to the two blocks made here.
        Dim col As Integer = 100 + New Random().Next(100000)
        Dim id As Integer = Data.HomepageBlock_Save(col, 2, HomepageBlockType.CustomHTML, "<b>two</b>")
        Dim id2 As Integer = Data.HomepageBlock_Save(col, 1, HomepageBlockType.ProductGrid, "")
        ' Turns a table into the array of its ID column in row order, so the asserts check
        ' ordering as well as content.
        Dim ids As Func(Of DataTable, Integer()) = Function(t) t.Rows.Cast(Of DataRow).Select(Function(x) CInt(x("ID"))).ToArray
        ' Blocks come back by sort order, not by ID: id2 (sort 1) comes before id (sort 2).
        ' Raising id2 to 3 reverses them.
        Assert.Equal(New Integer() {id2, id}, ids(Data.HomepageBlock_LoadForColumn(col).Tables(0)))
        Assert.True(Data.HomepageBlock_UpdateSortOrder(id2, 3))
        Assert.Equal(New Integer() {id, id2}, ids(Data.HomepageBlock_LoadForColumn(col).Tables(0)))
        ' HomepageBlock_Update can change the block type. The stored BlockType is compared as the
        ' enum's integer value.
        Assert.True(Data.HomepageBlock_Update(id, col, 2, HomepageBlockType.SearchBox, "x"))
        Assert.Equal(CInt(HomepageBlockType.SearchBox), CInt(Data.HomepageBlock_Load(id).Tables(0).Rows(0)("BlockType")))

        ' Items follow the same rule: i2 (sort 1) comes before i1 (sort 2) until i2 is moved to 5.
        Dim i1 As Integer = Data.HomepageBlockItem_Save(2, "P1", id2)
        Dim i2 As Integer = Data.HomepageBlockItem_Save(1, "P2", id2)
        Assert.Equal(New Integer() {i2, i1}, ids(Data.HomepageBlockItem_LoadForBlock(id2)))
        Assert.True(Data.HomepageBlockItem_UpdateSortOrder(i2, 5))
        ' HomepageBlock_Load returns a DataSet whose second table holds the block's items, ordered
        ' the same way as HomepageBlockItem_LoadForBlock.
        Assert.Equal(New Integer() {i1, i2}, ids(Data.HomepageBlock_Load(id2).Tables(1)))
        Assert.True(Data.HomepageBlockItem_Update(i1, 1, "P3", id2))
        Assert.Equal("P3", Data.HomepageBlockItem_Load(i1).Rows(0)("ItemContent"))
        Assert.True(Data.HomepageBlockItem_Delete(i1))
        Assert.Equal(New Integer() {i2}, ids(Data.HomepageBlockItem_LoadForBlock(id2)))
        Assert.True(Data.HomepageBlock_Delete(id))
        Assert.True(Data.HomepageBlock_Delete(id2))
        Assert.Empty(Data.HomepageBlock_LoadForColumn(col).Tables(0).Rows)
        ' After the block is deleted, no items remain for it, although i2 was never deleted on its
        ' own.
        Assert.Empty(Data.HomepageBlockItem_LoadForBlock(id2).Rows)
    End Sub

    <Fact>
    Public Sub VersionOfAFileUnderTheApplicationPath()
        ' The scope's second argument sets the application path to the test output folder, so a
        ' bare file name resolves to the assembly that holds DiagnosticServices.
        Using New WebRequestScope("", AppDomain.CurrentDomain.BaseDirectory)
            Dim file As String = IO.Path.GetFileName(GetType(DiagnosticServices).Assembly.Location)
            Dim info As Diagnostics.FileVersionInfo = Diagnostics.FileVersionInfo.GetVersionInfo(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, file))
            ' Each DiagnosticServices result is compared with FileVersionInfo read directly from
            ' the same path. A file that does not exist raises FileNotFoundException.
            Assert.Equal(info.FileName, DiagnosticServices.GetAssemblyVersionInfo(file).FileName)
            Assert.Equal(info.ProductVersion, DiagnosticServices.GetAssemblyVersionNumber(file))
            Assert.Equal(info.ProductName, DiagnosticServices.GetAssemblyProductName(file))
            Assert.Throws(Of IO.FileNotFoundException)(Function() DiagnosticServices.GetAssemblyVersionInfo(Unique("none") & ".dll"))
        End Using
    End Sub

    <Fact>
    Public Sub TopCustomersAndProductsOfTheLastMinutesOnAnyTimeZone()
        Using New WebRequestScope()
            ' StoreSettings and PlaceOrder come from OrderTests and prepare the store and one
            ' order for a unique email.
            OrderTests.StoreSettings()
            Dim email As String = Unique("top") & "@example.com"
            ' The body runs inside MembershipTests.InTimeZoneAheadOfUtc. The five-minute window is
            ' built from local Now, so the reports must compare order dates on the same time basis
            ' for the new order to fall inside it.
            MembershipTests.InTimeZoneAheadOfUtc(
                Sub()
                    Dim placed As Orders.Order = OrderTests.PlaceOrder(email)
                    Dim customers As DataTable = ReportingServices.GetTopCustomers(Now.AddMinutes(-5), Now)
                    Dim mine As DataRow = customers.Select("UserName = '" & email & "'")(0)
                    Assert.Equal(1, CInt(mine("OrderCount")))
                    ' The unique email as user name means only this order is counted: one order
                    ' with a total of 25.
                    Assert.Equal(25D, CDec(mine("Total")))
                    Dim products As DataTable = ReportingServices.GetTopProducts(Now.AddMinutes(-5), Now)
                    For Each item As Orders.OrderItem In placed.Items
                        ' Every placed item must appear with its sold quantity, SKU and display
                        ' name, matched by productID. Note the column names sku and name.
                        Dim row As DataRow = products.Select("productID = '" & item.ProductID & "'")(0)
                        Assert.Equal(item.Qty, CInt(row("QtySold")))
                        Assert.Equal(item.ProductID, row("sku"))
                        Assert.Equal(item.DisplayName, row("name"))
                    Next
                    ' A window from three to two days back excludes the order just placed.
                    Assert.Empty(ReportingServices.GetTopProducts(Now.AddDays(-3), Now.AddDays(-2)).Select("productID = '" & placed.Items(0).ProductID & "'"))
                End Sub)
        End Using
    End Sub

End Class
