Imports TorriTra.IXNOTRO.Core
Imports TorriTra.IXNOTRO.Core.Catalog
Imports TorriTra.IXNOTRO.DataLayer

Public Class CatalogItemsTests

    ''' <summary>
    ''' Appends the first 12 hex digits of a fresh GUID to the prefix, so IDs and names stay
    ''' distinct from rows left in the shared database by other runs. Unique("P") yields a
    ''' 13-character ID.
    ''' </summary>
    Private Shared Function Unique(ByVal prefix As String) As String
        Return prefix & Guid.NewGuid.ToString("N").Substring(0, 12)
    End Function

    ''' <summary>
    ''' Creates and saves an active product with 10 in stock at 10 each. The notice argument sets
    ''' the low-stock notice, which defaults to 0. The inventory and low-stock tests vary it to
    ''' change the status they expect.
    ''' </summary>
    Private Shared Function NewProduct(Optional ByVal notice As Integer = 0) As Product
        Dim p As New Product
        p.ID = Unique("P")
        p.ProductName = Unique("Item ")
        p.SitePrice = 10D
        p.Status = ProductStatus.Active
        p.InventoryAvailableQty = 10
        p.InventoryLowStockNotice = notice
        ' NotAvailable is the status the inventory test expects whenever no stock rises above the
        ' notice.
        p.InventoryNotAvailableStatus = ProductInventoryStatus.NotAvailable
        Assert.NotNull(CatalogServices.Products.CreateNewProduct(p))
        Return p
    End Function

    ''' <summary>
    ''' Creates a saved ProductChoice with a unique property name and the display name Size.
    ''' isShared decides whether GetAllShared lists it.
    ''' </summary>
    Private Shared Function NewChoice(ByVal typeCode As ProductChoiceType, ByVal isShared As Boolean) As ProductChoice
        Dim pc As New ProductChoice
        pc.PropertyName = Unique("Choice ")
        pc.DisplayName = "Size"
        pc.TypeCode = typeCode
        pc.IsShared = isShared
        Assert.True(CatalogServices.ProductChoices.CreateNew(pc))
        Return pc
    End Function

    ''' <summary>
    ''' Creates a saved item under the given choice with the same display text and value. Its 1.5
    ''' price adjustment is read back in ChoiceAndItemsUpdateMoveCloneAndInventoryKey.
    ''' </summary>
    Private Shared Function NewItem(ByVal choiceID As Integer, ByVal text As String, ByVal sortOrder As Integer) As ProductChoiceItem
        Dim pci As New ProductChoiceItem
        pci.ChoiceID = choiceID
        pci.DisplayText = text
        pci.DisplayValue = text
        pci.SortOrder = sortOrder
        pci.PriceAdjustment = 1.5D
        Assert.True(CatalogServices.ProductChoicesItems.CreateNew(pci))
        Return pci
    End Function

    ''' <summary>
    ''' Returns the IDs of a product's choices in the order GetChoicesForProduct yields them. MoveUp
    ''' and MoveDown change that order.
    ''' </summary>
    Private Shared Function ChoiceIDs(ByVal productID As String) As Integer()
        Return Array.ConvertAll(CatalogServices.ProductChoices.GetChoicesForProduct(productID), Function(c) c.ID)
    End Function

    ''' <summary>
    ''' Returns the item display texts of a choice in stored order. The choice ID is passed as a
    ''' string, the form GetItemsForChoice takes.
    ''' </summary>
    Private Shared Function ItemTexts(ByVal choiceID As Integer) As String()
        Return Array.ConvertAll(CatalogServices.ProductChoicesItems.GetItemsForChoice(CStr(choiceID)), Function(i) i.DisplayText)
    End Function

    <Fact>
    Public Sub ChoicesOfAProductAddMoveRemove()
        Dim p As Product = NewProduct()
        Dim own As New ProductChoice
        own.PropertyName = Unique("Color ")
        own.TypeCode = ProductChoiceType.TextField
        ' AddProductChoice saves the unsaved choice and links it to the product in one call,
        ' filling in own.ID, which the next line checks.
        Assert.True(CatalogServices.Products.AddProductChoice(p.ID, own))
        Assert.True(own.ID > 0)
        Dim sharedChoice As ProductChoice = NewChoice(ProductChoiceType.TextField, True)
        NewItem(sharedChoice.ID, "S", 1)
        NewItem(sharedChoice.ID, "M", 2)
        ' AddProductChoiceByID links an already saved choice, here the shared one with items S and
        ' M. The product then lists that choice under its own ID.
        Assert.True(CatalogServices.Products.AddProductChoiceByID(p.ID, sharedChoice.ID))
        ' The shared flag set by NewChoice puts sharedChoice in GetAllShared, while own, left
        ' unshared, stays out of it.
        Assert.Contains(CStr(sharedChoice.ID), Array.ConvertAll(CatalogServices.ProductChoices.GetAllShared().Select(), Function(r) CStr(r("ID"))))
        Assert.DoesNotContain(CStr(own.ID), Array.ConvertAll(CatalogServices.ProductChoices.GetAllShared().Select(), Function(r) CStr(r("ID"))))

        Dim choices() As ProductChoice = CatalogServices.ProductChoices.GetChoicesForProduct(p.ID)
        ' Choices come back in the order they were added, each loaded with its items.
        Assert.Equal(New Integer() {own.ID, sharedChoice.ID}, Array.ConvertAll(choices, Function(c) c.ID))
        ' Items follow their sort order of 1 and 2. own has none because only the shared choice
        ' was given items.
        Assert.Equal(New String() {"S", "M"}, Array.ConvertAll(choices(1).Items, Function(i) i.DisplayText))
        Assert.True(choices(1).IsShared)
        Assert.Empty(choices(0).Items)
        ' The DataTable form has one row per linked choice, 2 here, and the second table of the
        ' DataSet form also holds 2 rows.
        Assert.Equal(2, CatalogServices.ProductChoices.GetChoicesForProductAsDataTable(p.ID).Rows.Count)
        Dim ds As DataSet = CatalogServices.ProductChoices.GetChoicesForProductAsDataSet(p.ID)
        Assert.Equal(2, ds.Tables(1).Rows.Count)
        ' a new product carrying a new choice (with its item) and an existing one gets both
        Dim fit As New ProductChoice
        fit.PropertyName = Unique("Fit ")
        fit.TypeCode = ProductChoiceType.TextField
        fit.Items = New ProductChoiceItem() {New ProductChoiceItem With {.DisplayText = "Slim"}}
        Dim carrying As New Product
        carrying.ID = Unique("P")
        carrying.ProductName = Unique("Item ")
        carrying.Choices = New ProductChoice() {fit, sharedChoice}
        Assert.NotNull(CatalogServices.Products.CreateNewProduct(carrying))
        Assert.Equal(New Integer() {fit.ID, sharedChoice.ID}, ChoiceIDs(carrying.ID))
        Assert.Equal(New String() {"Slim"}, ItemTexts(fit.ID))
        ' The carrying product and its fit choice are removed here. sharedChoice stays because p
        ' still uses it.
        Assert.True(CatalogServices.Products.Delete(carrying.ID))
        Assert.True(CatalogServices.ProductChoices.Delete(fit.ID))

        ' Moving the first choice up or the last one down returns False and leaves the order
        ' unchanged.
        Assert.False(CatalogServices.ProductChoices.MoveUp(p.ID, own.ID))
        Assert.False(CatalogServices.ProductChoices.MoveDown(p.ID, sharedChoice.ID))
        ' A valid move swaps own with its neighbour, and MoveUp swaps it back.
        Assert.True(CatalogServices.ProductChoices.MoveDown(p.ID, own.ID))
        Assert.Equal(New Integer() {sharedChoice.ID, own.ID}, ChoiceIDs(p.ID))
        Assert.True(CatalogServices.ProductChoices.MoveUp(p.ID, own.ID))
        Assert.Equal(New Integer() {own.ID, sharedChoice.ID}, ChoiceIDs(p.ID))

        ' RemoveProductChoice only unlinks the choice: the product loses own, yet GetProductChoice
        ' still finds it.
        Assert.True(CatalogServices.Products.RemoveProductChoice(p.ID, own.ID))
        Assert.Equal(New Integer() {sharedChoice.ID}, ChoiceIDs(p.ID))
        Assert.NotNull(CatalogServices.ProductChoices.GetProductChoice(own.ID))
        ' Deleting a choice also drops its link, so p ends with no choices.
        Assert.True(CatalogServices.ProductChoices.Delete(sharedChoice.ID))
        Assert.Empty(ChoiceIDs(p.ID))
        Assert.True(CatalogServices.ProductChoices.Delete(own.ID))
        Assert.Null(CatalogServices.ProductChoices.GetProductChoice(own.ID))
        Assert.True(CatalogServices.Products.Delete(p.ID))
    End Sub

    <Fact>
    Public Sub ChoiceAndItemsUpdateMoveCloneAndInventoryKey()
        ' Starts from an unshared multiple choice and checks that Update stores the display name,
        ' text wrap and type code.
        Dim pc As ProductChoice = NewChoice(ProductChoiceType.MultipleChoiceField, False)
        pc.DisplayName = "Colour"
        pc.TextWrap = True
        Assert.True(CatalogServices.ProductChoices.Update(pc))
        Dim loaded As ProductChoice = CatalogServices.ProductChoices.GetProductChoice(pc.ID)
        Assert.Equal("Colour", loaded.DisplayName)
        Assert.True(loaded.TextWrap)
        Assert.Equal(ProductChoiceType.MultipleChoiceField, loaded.TypeCode)

        Dim red As ProductChoiceItem = NewItem(pc.ID, "Red", 1)
        Dim blue As ProductChoiceItem = NewItem(pc.ID, "Blue", 2)
        ' The item is loaded again rather than reusing red, so the update below runs on a loaded
        ' object. Its 1.5 price adjustment comes from NewItem.
        Dim item As ProductChoiceItem = CatalogServices.ProductChoicesItems.GetProductChoiceItem(red.ID)
        Assert.Equal(1.5D, item.PriceAdjustment)
        item.DisplayText = "Crimson"
        item.WeightAdjustment = 0.25D
        item.Selected = True
        ' Update stores the new text, the weight adjustment and the selected flag, all checked
        ' after a fresh load.
        Assert.True(CatalogServices.ProductChoicesItems.Update(item))
        item = CatalogServices.ProductChoicesItems.GetProductChoiceItem(red.ID)
        Assert.Equal("Crimson", item.DisplayText)
        Assert.Equal(0.25D, item.WeightAdjustment)
        Assert.True(item.Selected)

        ' Item moves take the item ID as a string plus the choice ID. red is still first, so it
        ' cannot move up.
        Assert.False(CatalogServices.ProductChoices.MoveItemUp(CStr(red.ID), pc.ID))
        Assert.True(CatalogServices.ProductChoices.MoveItemDown(CStr(red.ID), pc.ID))
        ' After MoveItemDown, red (now Crimson) follows Blue, and MoveItemUp restores the old
        ' order.
        Assert.Equal(New String() {"Blue", "Crimson"}, ItemTexts(pc.ID))
        Assert.True(CatalogServices.ProductChoices.MoveItemUp(CStr(red.ID), pc.ID))
        Assert.Equal(New String() {"Crimson", "Blue"}, ItemTexts(pc.ID))
        Assert.Equal(2, CatalogServices.ProductChoicesItems.GetItemsForChoiceAsDataTable(CStr(pc.ID)).Rows.Count)

        Dim cloneName As String = Unique("Clone ")
        ' Clone refuses a name made only of white space, and accepts a unique name.
        Assert.False(CatalogServices.ProductChoices.Clone(" ", pc.ID))
        Assert.True(CatalogServices.ProductChoices.Clone(cloneName, pc.ID))
        Dim stray As New ProductChoiceItem
        stray.ChoiceID = -5
        ' An item whose choice ID of -5 matches no choice is not saved, and CreateNew returns
        ' False.
        Assert.False(CatalogServices.ProductChoicesItems.CreateNew(stray))

        ' The inventory key joins item IDs in ascending order with a hyphen, whatever order they
        ' are passed in. For example, IDs 42 and 41 passed in that order give 41-42.
        Assert.Equal(Math.Min(red.ID, blue.ID) & "-" & Math.Max(red.ID, blue.ID),
                     CatalogServices.ProductChoices.GenerateInventoryKeyForItemIDs(blue.ID, red.ID))
        ' A single item ID gives just that ID as the key, with no hyphen.
        Assert.Equal(CStr(blue.ID), CatalogServices.ProductChoices.GenerateInventoryKeyForItemIDs(blue.ID))

        ' Deleting one item leaves its sibling in place, and deleting the choice leaves no items
        ' under its ID.
        Assert.True(CatalogServices.ProductChoicesItems.Delete(red.ID))
        Assert.Equal(New String() {"Blue"}, ItemTexts(pc.ID))
        Assert.True(CatalogServices.ProductChoices.Delete(pc.ID))
        Assert.Empty(ItemTexts(pc.ID))
    End Sub

    <Fact>
    Public Sub InventoryKeysAdjustAndEvaluateStatus()
        ' The notice of 2 is the threshold the status checks below compare stock against.
        Dim p As Product = NewProduct(2)
        ' Inventory keys belong to one product, and each carries its own quantity and an optional
        ' SKU.
        Assert.True(CatalogServices.ProductInventory.CreateNew(p.ID, "1-2", 1, "SKU-A"))
        Assert.True(CatalogServices.ProductInventory.CreateNew(p.ID, "1-3", 2, ""))
        ' A second key 1-3 for the same product is refused, as is a key for a product that does
        ' not exist.
        Assert.False(CatalogServices.ProductInventory.CreateNew(p.ID, "1-3", 5, ""))
        Assert.False(CatalogServices.ProductInventory.CreateNew(Unique("Missing"), "1-3", 5, ""))

        ' Keys of 1 and 2 make 3, but no key is above the notice of 2: not available.
        Dim loaded As Product = CatalogServices.Products.GetProductHeavy(p.ID, True)
        ' EvaluateInventoryStatus sets quantity and status on the passed object, and
        ' EvaluateInventoryStatusAndUpdate stores the summed 3, as the fresh load shows.
        CatalogServices.Products.EvaluateInventoryStatus(loaded)
        Assert.Equal(3, loaded.InventoryAvailableQty)
        Assert.Equal(ProductInventoryStatus.NotAvailable, loaded.InventoryStatus)
        CatalogServices.Products.EvaluateInventoryStatusAndUpdate(p.ID)
        Assert.Equal(3, CatalogServices.Products.GetProduct(p.ID, True).InventoryAvailableQty)

        ' Adjusting key 1-2 by 2 makes it 3. The sum becomes 3 + 2 = 5, and key 1-2 is now above
        ' the notice of 2, so the status turns Available.
        Assert.True(CatalogServices.ProductInventory.AdjustProductKeyInventory(p.ID, "1-2", 2))
        loaded = CatalogServices.Products.GetProductHeavy(p.ID, True)
        CatalogServices.Products.EvaluateInventoryStatus(loaded)
        Assert.Equal(5, loaded.InventoryAvailableQty)
        Assert.Equal(ProductInventoryStatus.Available, loaded.InventoryStatus)

        ' Update replaces both the quantity and the SKU of 1-3, so the keys read 3 and 7, listed
        ' in key order.
        Assert.True(CatalogServices.ProductInventory.Update(p.ID, "1-3", 7, "SKU-B"))
        Dim keys() As ProductInventoryKey = CatalogServices.ProductInventory.GetInventoryForProduct(p.ID)
        Assert.Equal(New String() {"1-2", "1-3"}, Array.ConvertAll(keys, Function(k) k.InventoryKey))
        Assert.Equal(New Integer() {3, 7}, Array.ConvertAll(keys, Function(k) k.Qty))
        Assert.Equal("SKU-B", keys(1).SKU)

        ' A multiple choice added to the product takes inventory along choice lines: its keys go.
        Dim pc As ProductChoice = NewChoice(ProductChoiceType.MultipleChoiceField, False)
        Assert.True(CatalogServices.Products.AddProductChoiceByID(p.ID, pc.ID))
        Assert.Empty(CatalogServices.ProductInventory.GetInventoryForProduct(p.ID))
        Assert.True(CatalogServices.Products.RemoveProductChoice(p.ID, pc.ID))
        CatalogServices.ProductChoices.Delete(pc.ID)

        ' With no keys left, the product-wide quantity is set directly. 2 is not above the notice
        ' of 2, so the status is NotAvailable. Adding 1 gives 3, which is above it, and the status
        ' becomes Available.
        Assert.True(CatalogServices.ProductInventory.SetProductInventoryTo(p.ID, 2))
        loaded = CatalogServices.Products.GetProduct(p.ID, True)
        Assert.Equal(2, loaded.InventoryAvailableQty)
        Assert.Equal(ProductInventoryStatus.NotAvailable, loaded.InventoryStatus)
        Assert.True(CatalogServices.ProductInventory.AdjustProductInventory(p.ID, 1))
        loaded = CatalogServices.Products.GetProduct(p.ID, True)
        Assert.Equal(3, loaded.InventoryAvailableQty)
        Assert.Equal(ProductInventoryStatus.Available, loaded.InventoryStatus)

        ' DeleteForProduct removes every key of the product, including this newly added one.
        Assert.True(CatalogServices.ProductInventory.CreateNew(p.ID, "4", 1, ""))
        Assert.True(CatalogServices.ProductInventory.DeleteForProduct(p.ID))
        Assert.Empty(CatalogServices.ProductInventory.GetInventoryForProduct(p.ID))
        Assert.True(CatalogServices.Products.Delete(p.ID))
    End Sub

    ''' <summary>
    ''' Walks up from the test base directory to the first ancestor that contains
    ''' stubs/run/mail/new, the folder where the mailed report shows up as files. The assert fails
    ''' if no ancestor has it.
    ''' </summary>
    Friend Shared Function MailFolder() As IO.DirectoryInfo
        Dim d As New IO.DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While d IsNot Nothing AndAlso Not IO.Directory.Exists(IO.Path.Combine(d.FullName, "stubs/run/mail/new"))
            d = d.Parent
        End While
        Assert.NotNull(d)
        Return New IO.DirectoryInfo(IO.Path.Combine(d.FullName, "stubs/run/mail/new"))
    End Function

    <Fact>
    Public Sub LowStockReportIsMailed()
        ' low has 10 in stock against a notice of 10. keyed has two keys of 1 against a notice of
        ' 5. fine has 10 against a notice of 1. Only the first two belong in the report.
        Dim low As Product = NewProduct(10)
        Dim keyed As Product = NewProduct(5)
        ' One key carries a SKU and the other has none, so the report lines checked below show the
        ' SKU for the first and the key itself for the second.
        Assert.True(CatalogServices.ProductInventory.CreateNew(keyed.ID, "8-9", 1, "SKU-" & keyed.ID))
        Assert.True(CatalogServices.ProductInventory.CreateNew(keyed.ID, "8-10", 1, ""))
        Dim fine As Product = NewProduct(1)
        ' A unique recipient lets the loop pick this message out from other mail files.
        Dim recipient As String = Unique("stock") & "@example.com"
        Assert.True(CatalogServices.ProductInventory.EmailLowStockReport(recipient))

        Dim body As String = Nothing
        ' The message may appear only after the call returns. The folder is polled up to 50 times,
        ' 100 ms apart (about five seconds), until a file mentions the recipient.
        For attempt As Integer = 1 To 50
            For Each f As IO.FileInfo In MailFolder().GetFiles()
                Dim text As String = IO.File.ReadAllText(f.FullName)
                If text.Contains(recipient) Then body = text
            Next
            If body IsNot Nothing Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.NotNull(body)
        ' A product without keys is reported as its ID, its name and its total quantity.
        Assert.Contains(low.ID & ", " & low.ProductName & ", 10", body)
        ' Keyed stock is reported once per key, naming the SKU when one is set and otherwise the
        ' inventory key, each with its own quantity.
        Assert.Contains(keyed.ID & ", " & keyed.ProductName & ", SKU-" & keyed.ID & ", 1", body)
        Assert.Contains(keyed.ID & ", " & keyed.ProductName & ", 8-10, 1", body)
        ' fine stays out because 10 is above its notice of 1.
        Assert.DoesNotContain(fine.ID, body)
        For Each p As Product In New Product() {low, keyed, fine}
            ' Keys are deleted before each product, and this cleanup asserts nothing.
            CatalogServices.ProductInventory.DeleteForProduct(p.ID)
            CatalogServices.Products.Delete(p.ID)
        Next
    End Sub

    <Fact>
    Public Sub ImagesOfAProduct()
        Dim p As Product = NewProduct()
        Dim front As New ProductImage
        front.ProductID = p.ID
        front.FileName = "images\front.jpg"
        front.Caption = "Front"
        ' Images attach to a product through ProductID, and an image for a product that does not
        ' exist is refused.
        Assert.True(CatalogServices.ProductImages.CreateNewProductImage(front))
        Dim back As New ProductImage
        back.ProductID = p.ID
        back.FileName = "images\back.jpg"
        Assert.True(CatalogServices.ProductImages.CreateNewProductImage(back))
        Dim stray As New ProductImage
        stray.ProductID = Unique("Missing")
        Assert.False(CatalogServices.ProductImages.CreateNewProductImage(stray))

        ' GetProductImage returns the stored ProductID, and Update stores a caption set after
        ' loading.
        Dim loaded As ProductImage = CatalogServices.ProductImages.GetProductImage(back.ID)
        Assert.Equal(p.ID, loaded.ProductID)
        loaded.Caption = "Back"
        Assert.True(CatalogServices.ProductImages.Update(loaded))
        Assert.Equal("Back", CatalogServices.ProductImages.GetProductImage(back.ID).Caption)

        ' Additional images come back in creation order, front then back, with the updated
        ' caption.
        Dim dt As DataTable = CatalogServices.Products.GetAdditionalImagesForProduct(p.ID)
        Assert.Equal(New String() {"Front", "Back"}, Array.ConvertAll(dt.Select(), Function(r) CStr(r("Caption"))))
        ' After deletion GetProductImage returns Nothing, and one image is left.
        Assert.True(CatalogServices.ProductImages.Delete(front.ID))
        Assert.Null(CatalogServices.ProductImages.GetProductImage(front.ID))
        Assert.Equal(1, CatalogServices.Products.GetAdditionalImagesForProduct(p.ID).Rows.Count)
        Assert.True(CatalogServices.Products.Delete(p.ID))
    End Sub

    <Fact>
    Public Sub FilesDownloadKeysAndPaymentStatus()
        ' The request scope is given the test base directory, the same directory the stored file
        ' path below is built from.
        Using New WebRequestScope("", AppDomain.CurrentDomain.BaseDirectory)
            Dim p As Product = NewProduct()
            ' A download takes the product ID, two numbers, a file name and a title. A product
            ' that does not exist is refused.
            Assert.True(CatalogServices.Files.AddNewFileDownload(p.ID, 60, 3, "manual.pdf", "Manual"))
            Assert.True(CatalogServices.Files.AddNewFileDownload(p.ID, 0, 0, "driver.zip", "Driver"))
            Assert.False(CatalogServices.Files.AddNewFileDownload(Unique("Missing"), 0, 0, "x.zip", "X"))
            Dim files As DataTable = CatalogServices.Files.GetDownloadsForProduct(p.ID)
            ' Downloads are listed by title, so Driver comes before Manual even though Manual was
            ' added first. The row indexes on the next lines depend on that order.
            Assert.Equal(New String() {"Driver", "Manual"}, Array.ConvertAll(files.Select(), Function(r) CStr(r("Title"))))
            Dim driverID As String = CStr(files.Rows(0)("FileID"))
            Dim manualID As String = CStr(files.Rows(1)("FileID"))
            Assert.Equal("manual.pdf", CatalogServices.Files.GetFileName(manualID))

            Dim o As New Orders.Order
            o.DownloadKey = Guid.NewGuid.ToString
            o.PaymentStatus = Orders.OrderPaymentStatus.Charged
            ' GenerateNewID must succeed here, because the payment status read back through the
            ' key below comes from this order.
            Assert.True(o.GenerateNewID())
            Assert.True(CatalogServices.Files.CreateDownloadKey(o.DownloadKey, manualID))
            Assert.True(CatalogServices.Files.CreateDownloadKey(o.DownloadKey, driverID))
            ' A key holds each file once, so adding driverID again is refused.
            Assert.False(CatalogServices.Files.CreateDownloadKey(o.DownloadKey, driverID))
            ' Recording a download of manual makes its row under the key show a Downloads count of
            ' 1.
            Assert.True(CatalogServices.Files.RecordDownload(o.DownloadKey, manualID))
            Dim forKey As DataTable = CatalogServices.Files.GetFilesForDownloadKey(o.DownloadKey)
            Assert.Equal(2, forKey.Rows.Count)
            Assert.Equal(1, CInt(forKey.Select("FileID = '" & manualID & "'")(0)("Downloads")))
            ' The data-layer method is called directly, to read the payment status through the
            ' download key alone.
            Dim df As New DataFunctions(WebAppSettings.ConnectionString)
            Assert.Equal(CInt(Orders.OrderPaymentStatus.Charged), df.DownloadKey_GetOrderPaymentStatus(o.DownloadKey))
            df.Dispose()

            ' The stored file is named from the product ID, an underscore, the file name and
            ' .config, inside a files folder. DeleteFileDownload is expected to remove it.
            Dim stored As String = AppDomain.CurrentDomain.BaseDirectory & "\files\" & p.ID & "_manual.pdf.config"
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(stored))
            IO.File.WriteAllText(stored, "file")
            Assert.True(CatalogServices.Files.DeleteFileDownload(manualID, p.ID))
            Assert.False(IO.File.Exists(stored))
            ' Deleting the download also removes it from the download key, which keeps only
            ' driver.
            Assert.Equal(1, CatalogServices.Files.GetDownloadsForProduct(p.ID).Rows.Count)
            Assert.Equal(1, CatalogServices.Files.GetFilesForDownloadKey(o.DownloadKey).Rows.Count)
            ' The order is removed first, then the remaining download and the product.
            Assert.True(OrderServices.DeleteOrder(o.ID))
            CatalogServices.Files.DeleteFileDownload(driverID, p.ID)
            Assert.True(CatalogServices.Products.Delete(p.ID))
        End Using
    End Sub

    <Fact>
    Public Sub ReviewsApproveKarmaAndLists()
        Dim p As Product = NewProduct()
        ' A random user ID keeps the per-user counts below apart from other data.
        Dim userID As Integer = New Random().Next(100000, 999999999)
        Dim first As New ProductReview
        first.ProductID = p.ID
        first.UserID = userID
        first.Rating = 4
        first.Description = "Good"
        ' A fixed time with seconds checks that ReviewDate is stored exactly.
        first.ReviewDate = New Date(2024, 1, 2, 3, 4, 5)
        Assert.True(CatalogServices.ProductReviews.CreateNew(first))
        Dim second As New ProductReview
        second.ProductID = p.ID
        second.UserID = userID
        second.Rating = 5
        ' Only second is approved at creation. first is left unapproved, as the load below
        ' confirms.
        second.Approved = True
        Assert.True(CatalogServices.ProductReviews.CreateNew(second))
        Dim stray As New ProductReview
        stray.ProductID = Unique("Missing")
        Assert.False(CatalogServices.ProductReviews.CreateNew(stray))

        Dim loaded As ProductReview = CatalogServices.ProductReviews.GetReview(first.ID)
        Assert.Equal(New Date(2024, 1, 2, 3, 4, 5), loaded.ReviewDate)
        Assert.False(loaded.Approved)
        loaded.Description = "Very good"
        Assert.True(CatalogServices.ProductReviews.Update(loaded))
        ' Karma changes add to the stored value: +3 and then -1 give 2.
        Assert.True(CatalogServices.ProductReviews.UpdateKarma(first.ID, 3))
        Assert.True(CatalogServices.ProductReviews.UpdateKarma(first.ID, -1))
        loaded = CatalogServices.ProductReviews.GetReview(first.ID)
        Assert.Equal("Very good", loaded.Description)
        Assert.Equal(2, loaded.Karma)

        ' With False only the approved record counts, and with True both count.
        Assert.Equal(1, CatalogServices.ProductReviews.GetForProduct(p.ID, False).Tables(0).Rows.Count)
        Assert.Equal(2, CatalogServices.ProductReviews.GetForProduct(p.ID, True).Tables(0).Rows.Count)
        ' For the user, False also counts only approved records: 1 now and 2 after first is
        ' approved.
        Assert.Equal(1, CatalogServices.ProductReviews.GetForUser(userID, False).Tables(0).Rows.Count)
        ' first is listed among the unapproved records until ApproveReview runs, and then it drops
        ' out of that list.
        Assert.Single(CatalogServices.ProductReviews.GetNotApprovedReviews().Tables(0).Select("ID = " & first.ID))

        Assert.True(CatalogServices.ProductReviews.ApproveReview(first.ID))
        ' Approving an ID that does not exist returns False.
        Assert.False(CatalogServices.ProductReviews.ApproveReview(-1))
        Assert.Equal(2, CatalogServices.ProductReviews.GetForUser(userID, False).Tables(0).Rows.Count)
        Assert.Empty(CatalogServices.ProductReviews.GetNotApprovedReviews().Tables(0).Select("ID = " & first.ID))

        Assert.True(CatalogServices.ProductReviews.Delete(first.ID))
        Assert.Null(CatalogServices.ProductReviews.GetReview(first.ID))
        CatalogServices.ProductReviews.Delete(second.ID)
        Assert.True(CatalogServices.Products.Delete(p.ID))
    End Sub

    <Fact>
    Public Sub VolumePricesAndPriceForAQuantity()
        Dim p As Product = NewProduct()
        ' Tiers are added out of order, 10 and then 5, and GetForProduct returns them by ascending
        ' quantity.
        Assert.True(CatalogServices.ProductVolumeDiscounts.CreateNew(p.ID, 10, 8D))
        Assert.True(CatalogServices.ProductVolumeDiscounts.CreateNew(p.ID, 5, 9D))
        Assert.False(CatalogServices.ProductVolumeDiscounts.CreateNew(Unique("Missing"), 5, 9D))
        Dim dt As DataTable = CatalogServices.ProductVolumeDiscounts.GetForProduct(p.ID).Tables(0)
        Assert.Equal(New Integer() {5, 10}, Array.ConvertAll(dt.Select(), Function(r) CInt(r("Qty"))))

        ' A quantity of 4 is below every tier and gets no rows. 7 reaches only the 5 tier, priced
        ' 9. 12 reaches both tiers, and its first row is the 10 tier, priced 8.
        Assert.Empty(CatalogServices.ProductVolumeDiscounts.GetByQtyForProduct(4, p.ID).Tables(0).Rows)
        Assert.Equal(9D, CDec(CatalogServices.ProductVolumeDiscounts.GetByQtyForProduct(7, p.ID).Tables(0).Rows(0)("Price")))
        Assert.Equal(8D, CDec(CatalogServices.ProductVolumeDiscounts.GetByQtyForProduct(12, p.ID).Tables(0).Rows(0)("Price")))

        ' Row 0 is the quantity-5 tier because rows are ordered by quantity.
        Dim fiveID As Integer = CInt(dt.Rows(0)("ID"))
        ' Changing that tier's price to 8.5 changes what quantity 7 finds. Once the tier is
        ' deleted, 7 finds nothing and one tier is left.
        Assert.True(CatalogServices.ProductVolumeDiscounts.Update(fiveID, p.ID, 5, 8.5D))
        Assert.Equal(8.5D, CDec(CatalogServices.ProductVolumeDiscounts.GetByQtyForProduct(7, p.ID).Tables(0).Rows(0)("Price")))
        Assert.True(CatalogServices.ProductVolumeDiscounts.Delete(fiveID))
        Assert.Empty(CatalogServices.ProductVolumeDiscounts.GetByQtyForProduct(7, p.ID).Tables(0).Rows)
        Assert.Single(CatalogServices.ProductVolumeDiscounts.GetForProduct(p.ID).Tables(0).Rows)
        Assert.True(CatalogServices.Products.Delete(p.ID))
    End Sub

End Class
