Imports System.Xml
Imports TorriTra.IXNOTRO.Core
Imports TorriTra.IXNOTRO.Core.Catalog
Imports TorriTra.IXNOTRO.Core.DataTransfer

Public Class DataTransferTests

    ''' <summary>
    ''' Appends the first 12 hex digits of a new GUID, so each run gets fresh names and IDs.
    ''' </summary>
    Private Shared Function Unique(ByVal prefix As String) As String
        Return prefix & Guid.NewGuid.ToString("N").Substring(0, 12)
    End Function

    ''' <summary>
    ''' The product ID starts with the tag, which is how OnlyOurs recognises it in the export. Price
    ''' 12.5 and available quantity 4 are checked again later.
    ''' </summary>
    Private Shared Function NewProduct(ByVal typeID As Integer, ByVal tag As String) As Product
        Dim p As New Product
        p.ID = Unique(tag)
        p.ProductName = Unique("Item ")
        p.ProductTypeID = typeID
        p.SitePrice = 12.5D
        p.InventoryAvailableQty = 4
        Assert.NotNull(CatalogServices.Products.CreateNewProduct(p))
        Return p
    End Function

    ''' <summary>
    ''' Adds the choice to the product, then one item per text with SortOrder 1, 2, … and
    ''' PriceAdjustment 0, 1, …. For example, "S", "M" gives S (sort 1, +0) and M (sort 2, +1). The
    ''' choice is reloaded so that Items carry their stored IDs.
    ''' </summary>
    Private Shared Function Choice(ByVal productID As String, ByVal typeCode As ProductChoiceType, ByVal isShared As Boolean, ByVal ParamArray texts() As String) As ProductChoice
        Dim pc As New ProductChoice
        pc.PropertyName = Unique("Choice ")
        pc.TypeCode = typeCode
        pc.IsShared = isShared
        Assert.True(CatalogServices.Products.AddProductChoice(productID, pc))
        For i As Integer = 0 To texts.Length - 1
            Dim pci As New ProductChoiceItem
            ' pc.ID is only known after AddProductChoice, so items can be added only once the
            ' choice exists.
            pci.ChoiceID = pc.ID
            pci.DisplayText = texts(i)
            pci.SortOrder = i + 1
            pci.PriceAdjustment = i
            Assert.True(CatalogServices.ProductChoicesItems.CreateNew(pci))
        Next
        Return CatalogServices.ProductChoices.GetProductChoice(pc.ID)
    End Function

    ' Keeps in the exported document only the elements of this test (by a name or ID inside them).
    Private Shared Function OnlyOurs(ByVal xml As String, ByVal tag As String) As String
        Dim doc As New XmlDocument
        doc.LoadXml(xml)
        ' Each XPath picks elements whose identifying field does not start with the tag. Products
        ' are matched on ID, the others on a name field.
        For Each path As String In New String() {"/IXNOTRO2004/Categories/Category[not(starts-with(Name,'" & tag & "'))]",
                "/IXNOTRO2004/ProductProperties/ProductProperty[not(starts-with(PropertyName,'" & tag & "'))]",
                "/IXNOTRO2004/ProductTypes/ProductType[not(starts-with(ProductTypeName,'" & tag & "'))]",
                "/IXNOTRO2004/Products/Product[not(starts-with(ID,'" & tag & "'))]",
                "/IXNOTRO2004/Users/User[not(starts-with(UserName,'" & tag & "'))]"}
            For Each n As XmlNode In doc.SelectNodes(path)
                n.ParentNode.RemoveChild(n)
            Next
        Next
        ' Root and section elements are kept even when emptied, so the import still sees every
        ' section.
        Return doc.OuterXml
    End Function

    ''' <summary>
    ''' Removes what hangs off a product before the product itself: choices, additional images,
    ''' volume discounts, reviews, file downloads and inventory. Only the final product delete is
    ''' asserted.
    ''' </summary>
    Private Shared Sub DeleteProduct(ByVal p As Product)
        For Each pc As ProductChoice In CatalogServices.ProductChoices.GetChoicesForProduct(p.ID)
            CatalogServices.ProductChoices.Delete(pc.ID)
        Next
        ' Select() with no filter gives the table's rows as an array to loop over.
        For Each r As DataRow In CatalogServices.Products.GetAdditionalImagesForProduct(p.ID).Select()
            CatalogServices.ProductImages.Delete(CInt(r("ImageID")))
        Next
        For Each r As DataRow In CatalogServices.ProductVolumeDiscounts.GetForProduct(p.ID).Tables(0).Select()
            CatalogServices.ProductVolumeDiscounts.Delete(CInt(r("ID")))
        Next
        For Each r As DataRow In CatalogServices.ProductReviews.GetForProduct(p.ID, True).Tables(0).Select()
            CatalogServices.ProductReviews.Delete(CInt(r("ID")))
        Next
        ' Downloads are deleted inside a WebRequestScope rooted at the test output folder, like
        ' the version test, so an application path is set.
        Using New WebRequestScope("", AppDomain.CurrentDomain.BaseDirectory)
            For Each r As DataRow In CatalogServices.Files.GetDownloadsForProduct(p.ID).Select()
                CatalogServices.Files.DeleteFileDownload(CStr(r("FileID")), p.ID)
            Next
        End Using
        CatalogServices.ProductInventory.DeleteForProduct(p.ID)
        Assert.True(CatalogServices.Products.Delete(p.ID))
    End Sub

    ''' <summary>
    ''' Looks a category up by exact name and asserts exactly one match, so a duplicate left by the
    ''' import fails the test. The returned ID is the category's current one.
    ''' </summary>
    Private Shared Function CategoryID(ByVal name As String) As Integer
        Dim rows() As DataRow = CatalogServices.Categories.ListAllCategories().Select("Name = '" & name & "'")
        Assert.Single(rows)
        Return CInt(rows(0)("ID"))
    End Function

    <Fact>
    Public Sub ExportDeleteImportGivesBackTheCatalog()
        ' Builds a two-level category tree, a multiple-choice property with one choice, a type
        ' using it, and two products. It then exports, deletes and re-imports them, and checks
        ' each link.
        Dim tag As String = Unique("X")
        Dim top As Category = CatalogServices.Categories.CreateNewCategory(tag & "Top", 0)
        Dim child As Category = CatalogServices.Categories.CreateNewCategory(tag & "Child", top.ID)
        Dim prop As New ProductProperty
        prop.PropertyName = tag & "Fabric"
        prop.TypeCode = ProductPropertyType.MultipleChoiceField
        Assert.NotNull(CatalogServices.ProductProperties.CreateNewProductProperty(prop))
        Assert.True(CatalogServices.ProductProperties.AddChoice(prop.ID, "Wool"))
        Dim pt As ProductType = CatalogServices.ProductTypes.CreateNewProductType(tag & "Type")
        Assert.True(CatalogServices.ProductTypes.AddProperty(pt.ID, prop.ID))

        Dim p As Product = NewProduct(pt.ID, tag)
        ' other is the target of the related-item link and also receives the shared colour choice.
        Dim other As Product = NewProduct(pt.ID, tag)
        Assert.True(CatalogServices.Products.SetPropertyValue(p.ID, prop.ID, "Wool"))
        Assert.True(CatalogServices.Products.AddCategoryToProduct(p.ID, CStr(child.ID)))
        Assert.True(CatalogServices.Products.AddRelatedItemToProduct(p.ID, other.ID))
        ' Two volume discounts, at 5 and 10 units, are read back in that order after import.
        Assert.True(CatalogServices.ProductVolumeDiscounts.CreateNew(p.ID, 5, 11D))
        Assert.True(CatalogServices.ProductVolumeDiscounts.CreateNew(p.ID, 10, 10D))
        Assert.True(CatalogServices.Files.AddNewFileDownload(p.ID, 60, 2, "manual.pdf", "Manual"))
        For Each caption As String In New String() {"Front", "Back"}
            Dim img As New ProductImage
            img.ProductID = p.ID
            img.FileName = caption & ".jpg"
            img.Caption = caption
            Assert.True(CatalogServices.ProductImages.CreateNewProductImage(img))
        Next
        Dim review As New ProductReview
        review.ProductID = p.ID
        review.Rating = 5
        review.Description = "Warm"
        review.Approved = True
        Assert.True(CatalogServices.ProductReviews.CreateNew(review))
        ' size belongs only to p (isShared False). colour is shared and also attached to other, so
        ' after import both products must point at one choice record.
        Dim size As ProductChoice = Choice(p.ID, ProductChoiceType.MultipleChoiceField, False, "S", "M")
        Dim colour As ProductChoice = Choice(p.ID, ProductChoiceType.RadioButtonList, True, "Red", "Blue")
        Assert.True(CatalogServices.Products.AddProductChoiceByID(other.ID, colour.ID))
        ' The inventory key is built from the item IDs of M (size item 1) and Red (colour item 0)
        ' and holds quantity 7. After import, the key is rebuilt from the imported item IDs and
        ' must match.
        Dim key As String = CatalogServices.ProductChoices.GenerateInventoryKeyForItemIDs(size.Items(1).ID, colour.Items(0).ID)
        Assert.True(CatalogServices.ProductInventory.CreateNew(p.ID, key, 7, ""))

        Dim user As Membership.UserAccount = MembershipServices.CreateUser(tag & "user", "secret1", tag & "@example.com", "Ann", "Buyer")
        Dim a As New Contacts.Address
        a.FirstName = "Ann"
        a.LastName = "Buyer"
        a.CompanyName = "Acme"
        a.StreetLine1 = "1 Main St"
        a.City = "Ottawa"
        a.CountryName = "Canada"
        ' The address is added to the user's collection and saved through UpdateUser, so the
        ' export includes it.
        user.Addresses.Add(a)
        MembershipServices.UpdateUser(user)

        Dim req As New XMLExportRequest
        req.ExportCategories = True
        req.ExportProductTypes = True
        req.ExportProducts = True
        req.ExportUsers = True
        ' OnlyOurs drops all other data, so the import below only recreates the records of this
        ' test.
        Dim xml As String = OnlyOurs(DataTransferServices.ExportXML(req), tag)

        ' Records are removed before what they refer to: products, the shared choice, type,
        ' property, child category, top category, then the user.
        DeleteProduct(p)
        DeleteProduct(other)
        CatalogServices.ProductChoices.Delete(colour.ID)
        Assert.True(CatalogServices.ProductTypes.DeleteProductType(pt.ID))
        Assert.True(CatalogServices.ProductProperties.DeleteProperty(prop.ID))
        Assert.True(CatalogServices.Categories.DeleteCategory(child.ID))
        Assert.True(CatalogServices.Categories.DeleteCategory(top.ID))
        Assert.True(MembershipServices.DeleteUser(user.UserName))

        Dim import As New XMLImportRequest
        import.xml = xml
        Assert.True(DataTransferServices.ImportXML(import))

        ' Categories are looked up by name because the import gives them new IDs. The child's
        ' ParentID must equal the new top's ID.
        Dim newTop As Integer = CategoryID(tag & "Top")
        Assert.Equal(newTop, CatalogServices.Categories.GetCategory(CategoryID(tag & "Child")).ParentID)
        Dim newType As Integer = CInt(CatalogServices.ProductTypes.ListProductTypes().Select("ProductTypeName = '" & tag & "Type'")(0)("ID"))
        ' The type has one property, so index 0 is the imported Fabric property.
        Dim newProp As ProductProperty = CatalogServices.ProductTypes.GetCurrentProperties(newType)(0)
        Assert.Equal(tag & "Fabric", newProp.PropertyName)
        Assert.Equal(New String() {"Wool"}, Array.ConvertAll(CatalogServices.ProductProperties.GetChoices(newProp.ID).Select(), Function(r) CStr(r("ChoiceName"))))

        ' The product is found again under p.ID, so the import keeps product IDs while type,
        ' property and category IDs are looked up afresh.
        Dim back As Product = CatalogServices.Products.GetProduct(p.ID, True)
        Assert.Equal(p.ProductName, back.ProductName)
        Assert.Equal(12.5D, back.SitePrice)
        Assert.Equal(newType, back.ProductTypeID)
        Assert.Equal("Wool", CatalogServices.Products.GetPropertyValue(p.ID, newProp.ID))
        ' The product's category link must point at the re-created child, compared as strings on
        ' both sides.
        Assert.Equal(CStr(CategoryID(tag & "Child")), CStr(CatalogServices.Products.GetCategories(p.ID).Rows(0)("ID")))
        Assert.Equal(other.ID, CStr(CatalogServices.Products.GetRelatedItems(p.ID, True).Rows(0)("ID")))
        Assert.Equal(New Integer() {5, 10}, Array.ConvertAll(CatalogServices.ProductVolumeDiscounts.GetForProduct(p.ID).Tables(0).Select(), Function(r) CInt(r("Qty"))))
        Dim files As DataTable = CatalogServices.Files.GetDownloadsForProduct(p.ID)
        Assert.Equal("manual.pdf", CStr(files.Rows(0)("FileName")))
        Assert.Equal("Manual", CStr(files.Rows(0)("Title")))
        ' Images come back in the order they were created: Front, then Back.
        Assert.Equal(New String() {"Front", "Back"}, Array.ConvertAll(CatalogServices.Products.GetAdditionalImagesForProduct(p.ID).Select(), Function(r) CStr(r("Caption"))))
        Assert.Equal("Warm", CStr(CatalogServices.ProductReviews.GetForProduct(p.ID, False).Tables(0).Rows(0)("Description")))

        Dim choices() As ProductChoice = CatalogServices.ProductChoices.GetChoicesForProduct(p.ID)
        ' Choices and their items keep their order: size before colour, S before M, Red before
        ' Blue.
        Assert.Equal(New String() {size.PropertyName, colour.PropertyName}, Array.ConvertAll(choices, Function(c) c.PropertyName))
        Assert.Equal(New String() {"S", "M"}, Array.ConvertAll(choices(0).Items, Function(i) i.DisplayText))
        Assert.Equal(New String() {"Red", "Blue"}, Array.ConvertAll(choices(1).Items, Function(i) i.DisplayText))
        ' other's only choice is the same record as p's second choice, so the import does not
        ' duplicate the shared choice.
        Assert.Equal(choices(1).ID, CatalogServices.ProductChoices.GetChoicesForProduct(other.ID)(0).ID)
        Dim keys() As ProductInventoryKey = CatalogServices.ProductInventory.GetInventoryForProduct(p.ID)
        Assert.Single(keys)
        ' Exactly one inventory key survives, equal to the key rebuilt from the imported M and Red
        ' items, and it keeps quantity 7.
        Assert.Equal(CatalogServices.ProductChoices.GenerateInventoryKeyForItemIDs(choices(0).Items(1).ID, choices(1).Items(0).ID), keys(0).InventoryKey)
        Assert.Equal(7, keys(0).Qty)

        ' The deleted user is recreated with name, email and the address's company and country.
        Dim u As Membership.UserAccount = MembershipServices.GetUser(tag & "user")
        Assert.Equal("Ann", u.FirstName)
        Assert.Equal(tag & "@example.com", u.Email)
        Assert.Equal("Acme", u.Addresses(0).CompanyName)
        Assert.Equal("Canada", u.Addresses(0).CountryName)
    End Sub

    <Fact>
    Public Sub EmptyCategoriesSectionStillImportsPropertiesAndUsers()
        Dim tag As String = Unique("E")
        Dim import As New XMLImportRequest
        ' Categories is present but empty. The import must still go on to properties and users,
        ' which are checked by name below.
        import.xml = "<IXNOTRO2004><Categories /><ProductProperties><ProductProperty><ID>1</ID><PropertyName>" & tag &
            "</PropertyName><TypeCode>1</TypeCode></ProductProperty></ProductProperties><Users><User><UserName>" & tag &
            "</UserName><Password>secret1</Password><Email>" & tag & "@example.com</Email></User></Users></IXNOTRO2004>"
        Assert.True(DataTransferServices.ImportXML(import))
        Assert.True(CatalogServices.ProductProperties.PropertyNameExists(tag))
        Assert.Equal(tag & "@example.com", MembershipServices.GetUser(tag).Email)
    End Sub

    <Fact>
    Public Sub InventoryLevelsExportAndImport()
        ' Product type 0 and tag "I". A key row with quantity 6 is added directly, and the export
        ' lists it inside the product's ProductInventoryLevel beside its own available quantity of
        ' 4.
        Dim p As Product = NewProduct(0, "I")
        Assert.True(CatalogServices.ProductInventory.CreateNew(p.ID, "3-4", 6, ""))
        Dim xml As String = DataTransferServices.InventoryXML.ExportInventoryXML()
        Dim doc As New XmlDocument
        doc.LoadXml(xml)
        Dim level As XmlNode = doc.SelectSingleNode("/IXNOTRO2004/ProductInventoryLevels/ProductInventoryLevel[ProductID='" & p.ID & "']")
        Assert.Equal("4", level.SelectSingleNode("InventoryAvailableQty").InnerText)
        Assert.Equal("6", level.SelectSingleNode("ProductInventoryKeys/ProductInventoryKey/Qty").InnerText)

        ' The exported document is edited in place and imported back: low-stock notice 2, message
        ' "Soon" and key quantity 9, each read back afterwards.
        level.SelectSingleNode("InventoryLowStockNotice").InnerText = "2"
        level.SelectSingleNode("InventoryNotAvailableMessage").InnerText = "Soon"
        level.SelectSingleNode("ProductInventoryKeys/ProductInventoryKey/Qty").InnerText = "9"
        Assert.True(DataTransferServices.InventoryXML.ImportInventoryXML(doc.OuterXml))
        Dim back As Product = CatalogServices.Products.GetProduct(p.ID, True)
        Assert.Equal(2, back.InventoryLowStockNotice)
        Assert.Equal("Soon", back.InventoryNotAvailableMessage)
        Assert.Equal(9, CatalogServices.ProductInventory.GetInventoryForProduct(p.ID)(0).Qty)
        ' Inventory rows are removed before the product, as in DeleteProduct.
        CatalogServices.ProductInventory.DeleteForProduct(p.ID)
        Assert.True(CatalogServices.Products.Delete(p.ID))
    End Sub

End Class
