Imports System.Web
Imports TorriTra.IXNOTRO.Core
Imports TorriTra.IXNOTRO.Core.Catalog
Imports TorriTra.IXNOTRO.DataLayer

Public Class CatalogTests

    ''' <summary>
    ''' Adds 12 GUID hex digits to the prefix, keeping names and IDs distinct across runs.
    ''' </summary>
    Private Shared Function Unique(ByVal prefix As String) As String
        Return prefix & Guid.NewGuid.ToString("N").Substring(0, 12)
    End Function

    ''' <summary>
    ''' Saves an active product of the given type, name and price with 10 in stock, with
    ''' BackOrderedAllowPurchase as its not-available status, and asserts that creation returned a
    ''' product.
    ''' </summary>
    Private Shared Function NewProduct(ByVal typeID As Integer, ByVal name As String, ByVal price As Decimal) As Product
        Dim p As New Product
        p.ID = Unique("P")
        p.ProductTypeID = typeID
        p.ProductName = name
        p.SitePrice = price
        p.Status = ProductStatus.Active
        p.InventoryAvailableQty = 10
        p.InventoryNotAvailableStatus = ProductInventoryStatus.BackOrderedAllowPurchase
        Assert.NotNull(CatalogServices.Products.CreateNewProduct(p))
        Return p
    End Function

    ''' <summary>
    ''' Collects the ID column of each row as a string, keeping row order so the asserts can check
    ''' sequences.
    ''' </summary>
    Private Shared Function Ids(ByVal dt As DataTable) As String()
        Dim result As New Generic.List(Of String)
        For Each r As DataRow In dt.Rows
            result.Add(CStr(r("ID")))
        Next
        Return result.ToArray
    End Function

    <Fact>
    Public Sub CategoriesCreateListMoveReparentAndDelete()
        ' Parent 0 makes top a root category. a and b are its children, created in that order.
        Dim top As Category = CatalogServices.Categories.CreateNewCategory(Unique("Top"), 0)
        Dim a As Category = CatalogServices.Categories.CreateNewCategory(Unique("A"), top.ID)
        Dim b As Category = CatalogServices.Categories.CreateNewCategory(Unique("B"), top.ID)
        ' The name check ignores case and a leading space, and is limited to the given parent: the
        ' same name under root 0 is not found.
        Assert.True(CatalogServices.Categories.CategoryNameAlreadyExists(" " & a.Name.ToUpper, top.ID))
        Assert.False(CatalogServices.Categories.CategoryNameAlreadyExists(a.Name, 0))

        Dim loaded As Category = CatalogServices.Categories.GetCategory(a.ID)
        Assert.Equal(a.Name, loaded.Name)
        Assert.Equal(top.ID, loaded.ParentID)
        ' UpdateCategory stores a description set on a loaded copy.
        loaded.Description = "shoes"
        Assert.True(CatalogServices.Categories.UpdateCategory(loaded))
        Assert.Equal("shoes", CatalogServices.Categories.GetCategory(a.ID).Description)

        ' Children are listed in creation order, and top appears among the root children and in
        ' the full list.
        Assert.Equal(New String() {CStr(a.ID), CStr(b.ID)}, Ids(CatalogServices.Categories.ListChildCategories(top.ID)))
        Assert.Contains(CStr(top.ID), Ids(CatalogServices.Categories.ListChildCategories(0)))
        Assert.Contains(CStr(a.ID), Ids(CatalogServices.Categories.ListAllCategories()))
        ' The neighbour data set has three tables. The first begins with top, the parent of a, and
        ' the second holds two rows.
        Dim n As DataSet = CatalogServices.Categories.ListNeighborCategories(a.ID)
        Assert.Equal(3, n.Tables.Count)
        Assert.Equal(CStr(top.ID), Ids(n.Tables(0))(0))
        Assert.Equal(2, n.Tables(1).Rows.Count)

        ' Each row of the full tree carries a depth, and a child's depth is one more than its
        ' parent's.
        Dim tree As DataTable = CatalogServices.Categories.GetFullCategoryTree()
        Dim topRow As DataRow = tree.Select("id = " & top.ID)(0)
        Assert.Equal(CInt(topRow("depth")) + 1, CInt(tree.Select("id = " & b.ID)(0)("depth")))

        ' MoveCategoryDown puts a after b, and MoveCategoryUp puts it first again.
        Assert.True(CatalogServices.Categories.MoveCategoryDown(a.ID))
        Assert.Equal(New String() {CStr(b.ID), CStr(a.ID)}, Ids(CatalogServices.Categories.ListChildCategories(top.ID)))
        Assert.True(CatalogServices.Categories.MoveCategoryUp(a.ID))
        Assert.Equal(CStr(a.ID), Ids(CatalogServices.Categories.ListChildCategories(top.ID))(0))

        Dim other As Category = CatalogServices.Categories.CreateNewCategory(Unique("Other"), 0)
        ' ChangeParentIDs moves b from top to other, so b becomes other's only child.
        Assert.True(CatalogServices.Categories.ChangeParentIDs(top.ID, other.ID, b.ID))
        Assert.Equal(New String() {CStr(b.ID)}, Ids(CatalogServices.Categories.ListChildCategories(other.ID)))

        ' Categories are deleted children before parents. Afterwards GetCategory returns an object
        ' whose ID differs from a's, not Nothing.
        For Each c As Category In New Category() {a, b, top, other}
            Assert.True(CatalogServices.Categories.DeleteCategory(c.ID))
        Next
        Assert.NotEqual(a.ID, CatalogServices.Categories.GetCategory(a.ID).ID)
    End Sub

    <Fact>
    Public Sub CategoryProductsBySourceTypeWithPaging()
        Dim pt As ProductType = CatalogServices.ProductTypes.CreateNewProductType(Unique("T"))
        ' The three products of one type are priced 20, 10 and 30. Only the first two are put into
        ' the category, one from the product side and one from the category side.
        Dim p1 As Product = NewProduct(pt.ID, "Alpha", 20D)
        Dim p2 As Product = NewProduct(pt.ID, "Beta", 10D)
        Dim p3 As Product = NewProduct(pt.ID, "Gamma", 30D)
        Dim c As Category = CatalogServices.Categories.CreateNewCategory(Unique("Cat"), 0)
        Assert.True(CatalogServices.Products.AddCategoryToProduct(p1.ID, CStr(c.ID)))
        Assert.True(CatalogServices.Categories.AddProductToCategory(c.ID, p2.ID))
        ' Both ways of linking count, giving an item count of 2.
        Assert.Equal(2, CatalogServices.Categories.GetItemCount(c.ID))
        Assert.Contains(CStr(c.ID), Ids(CatalogServices.Products.GetCategories(p1.ID)))
        ' GetNOTCategories leaves out the categories the product belongs to.
        Assert.DoesNotContain(CStr(c.ID), Ids(CatalogServices.Products.GetNOTCategories(p1.ID)))
        Assert.Equal(2, CatalogServices.Categories.GetProductsIgnoreInventory(c.ID).Rows.Count)
        ' The products not manually selected include p3 and exclude the linked p1.
        Dim notIn As String() = Ids(CatalogServices.Categories.GetProductsNotManuallySelected(c.ID))
        Assert.Contains(p3.ID, notIn)
        Assert.DoesNotContain(p1.ID, notIn)

        ' One column by one row makes pages of one product. GetProducts returns the page and sets
        ' total, passed by reference, to 2.
        c.GridColumns = 1
        c.GridRows = 1
        c.DisplayType = CategoryDisplayType.Grid
        Dim total As Integer = 0
        Dim page As DataTable = CatalogServices.Categories.GetProducts(c, 1, total, CategorySortOrder.ProductPrice)
        Assert.Equal(2, total)
        ' Sorted by price, page 1 holds Beta at 10 and page 2 holds Alpha at 20.
        Assert.Equal(New String() {p2.ID}, Ids(page))
        Assert.Equal(New String() {p1.ID}, Ids(CatalogServices.Categories.GetProducts(c, 2, total, CategorySortOrder.ProductPrice)))

        ' ByType ignores the manual links and lists all three products of the type. Page 0 returns
        ' them all at once, sorted by name.
        c.SourceType = CategorySourceType.ByType
        c.TypeID = pt.ID
        Assert.Equal(New String() {p1.ID, p2.ID, p3.ID}, Ids(CatalogServices.Categories.GetProducts(c, 0, total, CategorySortOrder.ProductName)))
        ' A price range of 15 to 25 keeps Alpha at 20 and drops Beta at 10.
        c.SourceType = CategorySourceType.PriceRange
        c.PriceRangeLow = 15D
        c.PriceRangeHigh = 25D
        Assert.Contains(p1.ID, Ids(CatalogServices.Categories.GetProducts(c, 0, total, CategorySortOrder.ProductName)))
        Assert.DoesNotContain(p2.ID, Ids(CatalogServices.Categories.GetProducts(c, 0, total, CategorySortOrder.ProductName)))

        ' Unlinking from the product side also lowers the item count to 1.
        Assert.True(CatalogServices.Products.RemoveCategoryFromProduct(p1.ID, CStr(c.ID)))
        Assert.Equal(1, CatalogServices.Categories.GetItemCount(c.ID))
        ' With the third and last arguments 0, the link points to category.aspx with the ID, the
        ' title is HTML-encoded and the text is left as is. With both set to 1 and a URL given, it
        ' points to that URL with a _blank target and no title.
        Assert.Equal("<a href=""category.aspx?categoryID=7"" title=""A&amp;B"">A&B</a>", CatalogServices.Categories.GenerateCategoryLinkTag(7, "A&B", 0, "", 0))
        Assert.Equal("<a href=""x.aspx"" target=""_blank"">X</a>", CatalogServices.Categories.GenerateCategoryLinkTag(7, "X", 1, "x.aspx", 1))
        CatalogServices.Categories.DeleteCategory(c.ID)
    End Sub

    <Fact>
    Public Sub CategoryStoredWithoutADisplayTypePagesAsAGrid()
        ' As example/seed.sql stores a category: no display type given.
        Dim helper As New SQLDataHelper
        ' The category is inserted directly through the stored procedure with only a name and a 1
        ' by 2 grid, and the new ID is read from the NewID column.
        helper.ConnectionString = WebAppSettings.ConnectionString
        Dim req As New DataRequest
        req.Command = "ixnotro_Category_i"
        req.CommandType = CommandType.StoredProcedure
        req.AddParameter("@Name", Unique("Seeded"))
        req.AddParameter("@GridColumns", 1)
        req.AddParameter("@GridRows", 2)
        Dim c As Category = CatalogServices.Categories.GetCategory(helper.ExecuteAndReadInteger(req, "NewID"))
        ' Three products of type 0 are linked to the seeded category.
        For Each name As String In New String() {"A", "B", "C"}
            Assert.True(CatalogServices.Categories.AddProductToCategory(c.ID, NewProduct(0, name, 1D).ID))
        Next
        ' Even without a display type, paging uses 1 column by 2 rows. Three products make pages
        ' of 2 and 1, so page 2 has a single row and total is 3.
        Dim total As Integer = 0
        Assert.Single(CatalogServices.Categories.GetProducts(c, 2, total, CategorySortOrder.ProductName).Rows)
        Assert.Equal(3, total)
        CatalogServices.Categories.DeleteCategory(c.ID)
    End Sub

    <Fact>
    Public Sub DeleteAllCategoriesEmptiesTheTree()
        Dim c As Category = CatalogServices.Categories.CreateNewCategory(Unique("Gone"), 0)
        CatalogServices.Categories.CreateNewCategory(Unique("Child"), c.ID)
        ' DeleteAllCategoriesFromSite removes every category, not only the two made here, so the
        ' full list ends up empty.
        CatalogServices.Categories.DeleteAllCategoriesFromSite()
        Assert.Equal(0, CatalogServices.Categories.ListAllCategories().Rows.Count)
    End Sub

    <Fact>
    Public Sub ProductsCreateLoadUpdateListAndDelete()
        Dim pt As ProductType = CatalogServices.ProductTypes.CreateNewProductType(Unique("T"))
        Dim id As String = Unique("P")
        ' CurrentProductCount rises by one with the new product.
        Dim count As Integer = CatalogServices.Products.CurrentProductCount()
        ' This overload creates a product from the type ID and the product ID alone.
        Assert.NotNull(CatalogServices.Products.CreateNewProduct(pt.ID, id))
        Assert.Equal(count + 1, CatalogServices.Products.CurrentProductCount())
        Assert.Contains(id, Ids(CatalogServices.Products.ListAllProducts()))

        Dim p As Product
        Using New WebRequestScope()
            ' Inside a request, the OrderLimitQuantity setting of 99 appears as the available
            ' quantity of this product, which was created with no stock given.
            HttpContext.Current.Application("OrderLimitQuantity") = "99"
            p = CatalogServices.Products.GetProduct(id)
            ' An unknown ID gives a product with an empty name, not Nothing.
            Assert.Equal("", CatalogServices.Products.GetProduct(Unique("NoSuch")).ProductName)
        End Using
        Assert.Equal(pt.ID, p.ProductTypeID)
        Assert.Equal(99, p.InventoryAvailableQty)
        p.ProductName = "Lamp"
        p.SitePrice = 12.5D
        p.TaxExempt = True
        p.InventoryNotAvailableStatus = ProductInventoryStatus.BackOrderedAllowPurchase
        ' Update stores the name, price and tax exemption, which are read back through
        ' GetProductHeavy.
        Assert.True(CatalogServices.Products.Update(p))
        Dim back As Product = CatalogServices.Products.GetProductHeavy(id, True)
        Assert.Equal("Lamp", back.ProductName)
        Assert.Equal(12.5D, back.SitePrice)
        Assert.True(back.TaxExempt)

        ' After Delete the product no longer appears in ListAllProducts.
        Assert.True(CatalogServices.Products.Delete(id))
        Assert.DoesNotContain(id, Ids(CatalogServices.Products.ListAllProducts()))
    End Sub

    <Fact>
    Public Sub ProductLoadUpdateDeleteOutsideARequest()
        Dim pt As ProductType = CatalogServices.ProductTypes.CreateNewProductType(Unique("T"))
        Dim p As Product = NewProduct(pt.ID, "Cached", 1D)
        ' outside a request, as data transfer and mail load and update products
        Dim heavy As Product = CatalogServices.Products.GetProductHeavy(p.ID, False)
        Assert.Equal("Cached", heavy.ProductName)
        heavy.ProductName = "Renamed"
        Assert.True(CatalogServices.Products.Update(heavy))
        Assert.Equal("Renamed", CatalogServices.Products.GetProduct(p.ID, True).ProductName)
        Assert.True(CatalogServices.Products.Delete(p.ID))
    End Sub

    <Fact>
    Public Sub CloneCopiesPropertiesCategoriesAndRelatedItems()
        ' The source is given a property value, a category, a related item, a choice with one
        ' item, an image and a volume tier, and the clone is expected to carry all of them.
        Dim pt As ProductType = CatalogServices.ProductTypes.CreateNewProductType(Unique("T"))
        Dim prop As Integer = CatalogServices.ProductProperties.CreateNewProductProperty(ProductPropertyType.TextField)
        ' The property is attached to the product type before a value is set for it.
        Assert.True(CatalogServices.ProductTypes.AddProperty(pt.ID, prop))
        Dim src As Product = NewProduct(pt.ID, "Source", 5D)
        Dim rel As Product = NewProduct(pt.ID, "Related", 6D)
        Dim c As Category = CatalogServices.Categories.CreateNewCategory(Unique("Cat"), 0)
        CatalogServices.Products.SetPropertyValue(src.ID, prop, "red")
        CatalogServices.Categories.AddProductToCategory(c.ID, src.ID)
        CatalogServices.Products.AddRelatedItemToProduct(src.ID, rel.ID)
        Dim pc As New ProductChoice
        pc.PropertyName = Unique("Engrave")
        pc.TypeCode = ProductChoiceType.MultipleChoiceField
        Assert.True(CatalogServices.Products.AddProductChoice(src.ID, pc))
        Dim item As New ProductChoiceItem
        item.ChoiceID = pc.ID
        item.DisplayText = "Gold"
        Assert.True(CatalogServices.ProductChoicesItems.CreateNew(item))
        Dim img As New ProductImage
        img.ProductID = src.ID
        img.FileName = "a.jpg"
        Assert.True(CatalogServices.ProductImages.CreateNewProductImage(img))
        Assert.True(CatalogServices.ProductVolumeDiscounts.CreateNew(src.ID, 10, 4D))

        Dim newID As String = Unique("P")
        ' Clone saves a copy under newID and adds (2) to the name.
        Dim copy As Product = CatalogServices.Products.Clone(src.ID, newID)
        Assert.Equal("Source (2)", CatalogServices.Products.GetProduct(newID).ProductName)
        ' The property value, the category and the related items carry over unchanged.
        Assert.Equal("red", CatalogServices.Products.GetPropertyValue(newID, prop))
        Assert.Contains(CStr(c.ID), Ids(CatalogServices.Products.GetCategories(newID)))
        Assert.Equal(New String() {rel.ID}, Ids(CatalogServices.Products.GetRelatedItems(newID)))
        ' Choices are copied as new rows with new IDs, and their items come with them.
        Dim copied As ProductChoice() = CatalogServices.ProductChoices.GetChoicesForProduct(newID)
        Assert.NotEqual(pc.ID, copied(0).ID)
        Assert.Equal("Gold", copied(0).Items(0).DisplayText)
        ' The image file name and the volume price are copied too.
        Assert.Equal("a.jpg", CStr(CatalogServices.Products.GetAdditionalImagesForProduct(newID).Rows(0)("FileName")))
        Assert.Equal(4D, CDec(CatalogServices.ProductVolumeDiscounts.GetForProduct(newID).Tables(0).Rows(0)("Price")))
        ' Only the category is deleted at the end. The products and the type stay.
        CatalogServices.Categories.DeleteCategory(c.ID)
    End Sub

    <Fact>
    Public Sub RelatedItemsAddListAndRemove()
        Dim pt As ProductType = CatalogServices.ProductTypes.CreateNewProductType(Unique("T"))
        Dim p As Product = NewProduct(pt.ID, "Main", 1D)
        Dim r1 As Product = NewProduct(pt.ID, "R1", 1D)
        Dim r2 As Product = NewProduct(pt.ID, "R2", 1D)
        ' Related items are listed in the order added. Removing r1 leaves r2, and r1 then shows up
        ' among the products that are not related.
        Assert.True(CatalogServices.Products.AddRelatedItemToProduct(p.ID, r1.ID))
        Assert.True(CatalogServices.Products.AddRelatedItemToProduct(p.ID, r2.ID))
        Assert.Equal(New String() {r1.ID, r2.ID}, Ids(CatalogServices.Products.GetRelatedItems(p.ID, True)))
        Assert.True(CatalogServices.Products.RemoveRelatedItemFromProduct(p.ID, r1.ID))
        Assert.Equal(New String() {r2.ID}, Ids(CatalogServices.Products.GetRelatedItems(p.ID)))
        Dim notRelated As String() = Ids(CatalogServices.Products.GetNOTRelatedItems(p.ID))
        Assert.Contains(r1.ID, notRelated)
        Assert.DoesNotContain(r2.ID, notRelated)
    End Sub

    <Fact>
    Public Sub ProductTypesAndTheirProperties()
        Dim name As String = Unique("T")
        Dim pt As ProductType = CatalogServices.ProductTypes.CreateNewProductType(name)
        ' ProductTypeNameExists and the ID-to-name lookup both find the new type.
        Assert.True(CatalogServices.ProductTypes.ProductTypeNameExists(name))
        Assert.Equal(name, CatalogServices.ProductTypes.TranslateProductTypeIDToString(pt.ID))
        pt.ProductTypeName = name & "x"
        Assert.True(CatalogServices.ProductTypes.UpdateProductType(pt))
        Assert.Equal(name & "x", CatalogServices.ProductTypes.GetProductType(pt.ID).ProductTypeName)
        ' ProductTypeHasProducts turns True once a product of the type exists.
        Assert.False(CatalogServices.ProductTypes.ProductTypeHasProducts(pt.ID))
        NewProduct(pt.ID, "Has", 1D)
        Assert.True(CatalogServices.ProductTypes.ProductTypeHasProducts(pt.ID))

        ' CreateNewProductProperty with a type code returns the new property's ID, and
        ' CopyProductProperty returns the copy's ID.
        Dim p1 As Integer = CatalogServices.ProductProperties.CreateNewProductProperty(ProductPropertyType.TextField)
        Dim p2 As Integer = CatalogServices.ProductProperties.CopyProductProperty(p1)
        ' The copy's expected name ends in (2), the same suffix Products.Clone gives a copied
        ' product name.
        Assert.Equal("New Property (2)", CatalogServices.ProductProperties.GetProperty(p2).PropertyName)
        Assert.True(CatalogServices.ProductTypes.AddProperty(pt.ID, p1))
        Assert.True(CatalogServices.ProductTypes.AddProperty(pt.ID, p2))
        ' A type's properties are listed in the order added, and MovePropertyDown and
        ' MovePropertyUp swap p1 with p2 and back.
        Assert.Equal(New String() {CStr(p1), CStr(p2)}, Ids(CatalogServices.ProductTypes.GetCurrentPropertiesAsDataTable(pt.ID)))
        Assert.True(CatalogServices.ProductTypes.MovePropertyDown(pt.ID, p1))
        Assert.Equal(p2, CatalogServices.ProductTypes.GetCurrentProperties(pt.ID)(0).ID)
        Assert.True(CatalogServices.ProductTypes.MovePropertyUp(pt.ID, p1))
        Assert.Equal(p1, CatalogServices.ProductTypes.GetCurrentProperties(pt.ID)(0).ID)
        ' Removing p2 from the type returns it to the available list, while p1 is still assigned
        ' and so absent from it.
        Assert.True(CatalogServices.ProductTypes.RemoveProperty(pt.ID, p2))
        Assert.Contains(CStr(p2), Ids(CatalogServices.ProductTypes.GetAvailableProperties(pt.ID)))
        Assert.DoesNotContain(CStr(p1), Ids(CatalogServices.ProductTypes.GetAvailableProperties(pt.ID)))

        Dim other As New ProductType
        other.ProductTypeName = Unique("T")
        ' This overload saves a ProductType object. Deleting the empty type removes it from
        ' ListProductTypes.
        Dim empty As ProductType = CatalogServices.ProductTypes.CreateNewProductType(other)
        Assert.True(CatalogServices.ProductTypes.DeleteProductType(empty.ID))
        Assert.Equal(0, CatalogServices.ProductTypes.ListProductTypes().Select("ID = " & empty.ID).Length)
    End Sub

    <Fact>
    Public Sub PropertiesWithChoices()
        Dim p As New ProductProperty
        p.PropertyName = Unique("Color")
        p.DisplayName = "Color"
        p.TypeCode = ProductPropertyType.MultipleChoiceField
        ' Saving the object sets its ID, which the rest of the test uses.
        Assert.NotNull(CatalogServices.ProductProperties.CreateNewProductProperty(p))
        Assert.True(CatalogServices.ProductProperties.PropertyNameExists(p.PropertyName))
        ' The multiple choice type code translates to the label Multiple Choice.
        Assert.Equal("Multiple Choice", CatalogServices.ProductProperties.TranslateProductPropertyTypeCodeToString(p.TypeCode))
        p.DisplayName = "Colour"
        p.DisplayOnSite = True
        ' UpdateProperty stores the display name and the DisplayOnSite flag.
        Assert.True(CatalogServices.ProductProperties.UpdateProperty(p))
        Dim back As ProductProperty = CatalogServices.ProductProperties.GetProperty(p.ID)
        Assert.Equal("Colour", back.DisplayName)
        Assert.True(back.DisplayOnSite)
        Assert.Contains(CStr(p.ID), Ids(CatalogServices.ProductProperties.ListProductProperties()))

        ' AddChoice accepts either the property ID or the property object.
        Assert.True(CatalogServices.ProductProperties.AddChoice(p.ID, "Red"))
        Assert.True(CatalogServices.ProductProperties.AddChoice(p, "Blue"))
        ' Choice IDs come back in the order added, and MoveChoiceDown and MoveChoiceUp swap the
        ' first two.
        Dim choices As String() = Ids(CatalogServices.ProductProperties.GetChoices(p.ID))
        Assert.True(CatalogServices.ProductProperties.MoveChoiceDown(p.ID, CInt(choices(0))))
        Assert.Equal(choices(1), Ids(CatalogServices.ProductProperties.GetChoices(p.ID))(0))
        Assert.True(CatalogServices.ProductProperties.MoveChoiceUp(p.ID, CInt(choices(0))))
        Assert.Equal(choices(0), Ids(CatalogServices.ProductProperties.GetChoices(p.ID))(0))
        ' Deleting one choice leaves one. Deleting the property frees its name again.
        Assert.True(CatalogServices.ProductProperties.DeleteChoice(CInt(choices(0))))
        Assert.Equal(1, CatalogServices.ProductProperties.GetChoices(p.ID).Rows.Count)

        Assert.True(CatalogServices.ProductProperties.DeleteProperty(p))
        Assert.False(CatalogServices.ProductProperties.PropertyNameExists(p.PropertyName))
    End Sub

    <Fact>
    Public Sub PropertyValuesWithFallbacks()
        Dim pt As ProductType = CatalogServices.ProductTypes.CreateNewProductType(Unique("T"))
        Dim prod As Product = NewProduct(pt.ID, "Valued", 1D)
        ' Neither property is attached to pt yet, and values are still read and set for the
        ' product.
        Dim withDefault As New ProductProperty
        withDefault.PropertyName = Unique("Size")
        withDefault.TypeCode = ProductPropertyType.TextField
        withDefault.DefaultValue = "M"
        CatalogServices.ProductProperties.CreateNewProductProperty(withDefault)
        Dim money As Integer = CatalogServices.ProductProperties.CreateNewProductProperty(ProductPropertyType.CurrencyField)

        ' With no value stored, the text property returns its DefaultValue M and the currency
        ' property returns 0.
        Assert.Equal("M", CatalogServices.Products.GetPropertyValue(prod.ID, withDefault.ID))
        Assert.Equal("0", CatalogServices.Products.GetPropertyValue(prod.ID, money))
        Assert.True(CatalogServices.Products.SetPropertyValue(prod.ID, withDefault.ID, "L"))
        ' The second SetPropertyValue replaces the first, so XL is read back, and the product has
        ' 2 value rows, one per property.
        Assert.True(CatalogServices.Products.SetPropertyValue(prod.ID, withDefault.ID, "XL"))
        Assert.True(CatalogServices.Products.SetPropertyValue(prod.ID, money, "9.99"))
        Assert.Equal("XL", CatalogServices.Products.GetPropertyValue(prod.ID, withDefault.ID))
        Assert.Equal(2, CatalogServices.Products.GetAllPropertyValues(prod.ID).Rows.Count)

        Dim target As Product = NewProduct(pt.ID, "Target", 1D)
        ' withDefault is attached to the type before CopyPropertiesToProduct copies XL into
        ' target.
        CatalogServices.ProductTypes.AddProperty(pt.ID, withDefault.ID)
        Assert.True(CatalogServices.Products.CopyPropertiesToProduct(prod, target))
        Assert.Equal("XL", CatalogServices.Products.GetPropertyValue(target.ID, withDefault.ID))
    End Sub

    <Fact>
    Public Sub ProductListsAndKeywordSearch()
        ' The unique keyword matches only the three products named with it.
        Dim word As String = Unique("kw")
        Dim pt As ProductType = CatalogServices.ProductTypes.CreateNewProductType(Unique("T"))
        Dim m As New Contacts.Manufacturer
        m.DisplayName = Unique("M")
        Assert.True(ContactServices.Manufacturers.CreateNew(m))
        Dim v As New Contacts.Vendor
        v.DisplayName = Unique("V")
        Assert.True(ContactServices.Vendors.CreateNew(v))
        ' cheap costs 3, dear 9 and off 1. off is then disabled, and off and cheap are given the
        ' manufacturer and the vendor.
        Dim cheap As Product = NewProduct(pt.ID, "Zed " & word, 3D)
        Dim dear As Product = NewProduct(pt.ID, "Abe " & word, 9D)
        Dim off As Product = NewProduct(pt.ID, "Off " & word, 1D)
        off.Status = ProductStatus.Disabled
        off.ManufacturerID = m.ID
        off.VendorID = v.ID
        off.ParentID = 0
        CatalogServices.Products.Update(off)
        cheap.ManufacturerID = m.ID
        cheap.VendorID = v.ID
        CatalogServices.Products.Update(cheap)

        ' With False the disabled product is left out, and names sort Abe before Zed. With True
        ' all three appear, sorted by price 1, 3, 9.
        Assert.Equal(New String() {dear.ID, cheap.ID}, Ids(CatalogServices.Products.FindProductsByKeyword(word, 10, CategorySortOrder.ProductName, False)))
        Assert.Equal(New String() {off.ID, cheap.ID, dear.ID}, Ids(CatalogServices.Products.FindProductsByKeyword(word, 10, CategorySortOrder.ProductPrice, True)))
        ' The second argument caps the rows: 10 allowed all three, while 1 returns one.
        Assert.Equal(1, CatalogServices.Products.FindProductsByKeyword(word, 1, CategorySortOrder.ProductName, True).Rows.Count)

        ' FindProductsByType leaves out the disabled product, and the admin form includes it.
        Assert.Equal(New String() {dear.ID, cheap.ID}, Ids(CatalogServices.Products.FindProductsByType(pt.ID, CategorySortOrder.ProductName)))
        Assert.Equal(3, CatalogServices.Products.FindProductsByType_ADMIN(pt.ID).Rows.Count)
        ' The admin manufacturer and vendor lookups count both off and cheap.
        Assert.Equal(2, CatalogServices.Products.FindByManufacturer_Admin(m.ID).Rows.Count)
        Assert.Equal(2, CatalogServices.Products.FindByVendor_Admin(v.ID).Rows.Count)
        Dim df As New DataFunctions(WebAppSettings.ConnectionString)
        ' The data-layer lookups, called with 1 as the second argument, return only cheap and not
        ' the disabled off.
        Assert.Equal(New String() {cheap.ID}, Ids(df.Product_SelectByManufacturer(m.ID, 1)))
        Assert.Equal(New String() {cheap.ID}, Ids(df.Product_SelectByVendor(v.ID, 1)))
        Assert.Contains(dear.ID, Ids(df.Product_SelectLatestProducts(50, 9999)))
        ' The creation-date filter includes cheap for a start one day back and excludes it for a
        ' start one day ahead.
        Assert.Contains(cheap.ID, Ids(df.Product_SelectByCreationDate(Date.Now.AddDays(-1))))
        Assert.DoesNotContain(cheap.ID, Ids(df.Product_SelectByCreationDate(Date.Now.AddDays(1))))
        Dim parent As New Product
        ' The parent's ID is a random number because dear.ParentID is an Integer filled by
        ' converting that ID with CInt.
        parent.ID = CStr(New Random().Next(100000000, 999999999))
        parent.ProductTypeID = pt.ID
        CatalogServices.Products.CreateNewProduct(parent)
        dear.ParentID = CInt(parent.ID)
        CatalogServices.Products.Update(dear)
        ' Once dear points to the parent, it is the one variant listed for it.
        Assert.Equal(New String() {dear.ID}, Ids(df.Product_ListVariantProducts(parent.ID)))
        df.Dispose()

        Dim box As New Product
        box.ShippingLength = 2
        box.ShippingWidth = 5
        box.ShippingHeight = 9
        ' SortShippingSizes reorders the dimensions largest first into length, width and height:
        ' 2, 5, 9 become 9, 5, 2.
        CatalogServices.Products.SortShippingSizes(box)
        Assert.Equal({9.0, 5.0, 2.0}, {box.ShippingLength, box.ShippingWidth, box.ShippingHeight})
    End Sub

    <Fact>
    Public Sub ManufacturersAndVendors()
        Dim m As New Contacts.Manufacturer
        ' A name beginning with Q puts the manufacturer in the Q to R alphabetical range and
        ' outside the ! to P range.
        m.DisplayName = "Q" & Unique("")
        m.EmailAddress = "m@example.com"
        m.Address.City = "Springfield"
        Assert.True(ContactServices.Manufacturers.CreateNew(m))
        ' GetManufacturer returns the nested address, and Update stores a changed e-mail address.
        Dim back As Contacts.Manufacturer = ContactServices.Manufacturers.GetManufacturer(m.ID)
        Assert.Equal("Springfield", back.Address.City)
        back.EmailAddress = "n@example.com"
        Assert.True(ContactServices.Manufacturers.Update(back))
        Assert.Equal("n@example.com", ContactServices.Manufacturers.GetManufacturer(m.ID).EmailAddress)
        Assert.Contains(CStr(m.ID), Ids(ContactServices.Manufacturers.ListManufacturers()))
        Assert.Contains(CStr(m.ID), Ids(ContactServices.Manufacturers.ListManufacturersAlphabetical("Q", "R")))
        Assert.DoesNotContain(CStr(m.ID), Ids(ContactServices.Manufacturers.ListManufacturersAlphabetical("!", "P")))
        Assert.True(ContactServices.Manufacturers.ListManufacturersAlphabeticalCount()(16) > 0)
        ' After Delete, GetManufacturer returns Nothing.
        Assert.True(ContactServices.Manufacturers.Delete(m.ID))
        Assert.Null(ContactServices.Manufacturers.GetManufacturer(m.ID))

        ' Vendors follow the same pattern: create, update, read back, list, alphabetical range and
        ' delete, ending with Nothing from GetVendor.
        Dim v As New Contacts.Vendor
        v.DisplayName = "Q" & Unique("")
        v.Address.City = "Shelbyville"
        Assert.True(ContactServices.Vendors.CreateNew(v))
        v.EmailAddress = "v@example.com"
        Assert.True(ContactServices.Vendors.Update(v))
        Dim vb As Contacts.Vendor = ContactServices.Vendors.GetVendor(v.ID)
        Assert.Equal("v@example.com", vb.EmailAddress)
        Assert.Equal("Shelbyville", vb.Address.City)
        Assert.Contains(CStr(v.ID), Ids(ContactServices.Vendors.ListVendors()))
        Assert.Contains(CStr(v.ID), Ids(ContactServices.Vendors.ListVendorsAlphabetical("Q", "R")))
        Assert.True(ContactServices.Vendors.ListVendorsAlphabeticalCount()(16) > 0)
        Assert.True(ContactServices.Vendors.Delete(v.ID))
        Assert.Null(ContactServices.Vendors.GetVendor(v.ID))
    End Sub

    <Fact>
    Public Sub WishListAddListRemove()
        Dim pt As ProductType = CatalogServices.ProductTypes.CreateNewProductType(Unique("T"))
        Dim p1 As Product = NewProduct(pt.ID, "W1", 1D)
        Dim p2 As Product = NewProduct(pt.ID, "W2", 1D)
        ' A random user ID keeps this wish list apart from other rows.
        Dim user As Integer = New Random().Next(100000, 900000000)
        Dim df As New DataFunctions(WebAppSettings.ConnectionString)
        Assert.True(df.WishList_Add(user, p1.ID))
        Assert.True(df.WishList_Add(user, p2.ID))
        Assert.Equal(2, df.WishList_SelectForUser(user).Rows.Count)
        ' WishList_Delete removes only p1, leaving p2 as the single entry.
        Assert.True(df.WishList_Delete(user, p1.ID))
        Dim left As DataTable = df.WishList_SelectForUser(user)
        Assert.Equal(p2.ID, CStr(left.Rows(0)("ProductID")))
        Assert.Equal(1, left.Rows.Count)
        df.Dispose()
    End Sub

    <Fact>
    Public Sub PersonalizedStyleSheetFollowsSessionAndDefault()
        Using New WebRequestScope()
            Dim ctx As HttpContext = HttpContext.Current
            ' With personalized themes on and no session style, the application's
            ' CurrentStyleSheet is used.
            ctx.Application("AllowPersonalizedThemes") = "1"
            ctx.Application("CurrentStyleSheet") = "Plain"
            Assert.Equal("Plain", PersonalizationServices.GetPersonalizedStyleSheet())
            ' A StyleSheet value in the session takes over while themes are on.
            ctx.Session("StyleSheet") = "Session"
            Assert.Equal("Session", PersonalizationServices.GetPersonalizedStyleSheet())
            ' Turning themes off goes back to the application style sheet even though the session
            ' value is still set.
            ctx.Application("AllowPersonalizedThemes") = "0"
            Assert.Equal("Plain", PersonalizationServices.GetPersonalizedStyleSheet())
        End Using
    End Sub

End Class
