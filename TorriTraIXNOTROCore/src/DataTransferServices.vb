' Writes catalog data and user accounts into one indented XML string, and rebuilds those records
' from such a string. Export walks the catalog and membership services' tables and writes nested
' elements through a single XmlTextWriter. Import re-reads the same text four times, each with a
' new forward-only XmlTextReader, so records are created in dependency order: categories,
' properties and users first, then product types, then products, and last related items and
' inventory keys. Hashtables filled in earlier passes map document IDs to the IDs of newly created
' records, and later passes look them up. Each Parse routine reads forward to the end tag of its
' own element, so caller and callee share one reader position. The nested InventoryXML class
' reuses the product inventory-key writer and updates existing products in place instead of
' creating them.
#Region "namespaces"
Imports System.Xml
Imports System.IO
Imports TorriTra.IXNOTRO.Core.DataTransfer
#End Region

''' <summary>
''' Shared entry points that write the store's catalog and user accounts to one XML document
''' rooted at IXNOTRO2004, and read such a document back. Reading creates new records and maps
''' the document's IDs to the new ones. The nested InventoryXML class moves stock levels only.
''' </summary>
Public NotInheritable Class DataTransferServices

#Region "Constructors"

    ''' <summary>
    ''' Private so the class cannot be instantiated; every member is Shared and is reached through
    ''' the type name.
    ''' </summary>
    Private Sub New()
    End Sub

#End Region

#Region "Export Methods"

    '----------------------------------------------------------------------
    ' Description:
    '   Exports the requested catalog and user data as an XML document.
    '----------------------------------------------------------------------
    Public Shared Function ExportXML(ByVal req As DataTransfer.XMLExportRequest) As String
        ' Which sections appear depends only on the request's four Export flags. A request with
        ' every flag off still yields an empty IXNOTRO2004 root element.
        Return RunExport(req)
    End Function

#End Region

#Region "Import Methods"

    ''' <summary>
    ''' RunImport returns only True when it completes, so a failure reaches the caller as an
    ''' exception rather than as False. No transaction is opened here, so records created before an
    ''' exception stay in place.
    ''' </summary>
    Public Shared Function ImportXML(ByVal req As DataTransfer.XMLImportRequest) As Boolean
        Dim result As Boolean = False
        result = RunImport(req)
        Return result
    End Function

#End Region

#Region "Export Implementation"

    ''' <summary>
    ''' Builds the document in memory. A StringWriter backs the XmlTextWriter, and each enabled
    ''' section writes its elements under the IXNOTRO2004 root. The writer is flushed and closed
    ''' before the buffer is read, so no pending output is lost.
    ''' </summary>
    Private Shared Function RunExport(ByVal req As DataTransfer.XMLExportRequest) As String
        Dim result As String = ""
        Dim stringWriter As New StringWriter
        Dim xmlWriter As New XmlTextWriter(stringWriter)
        xmlWriter.Formatting = Formatting.Indented
        ' With Formatting.Indented, each nesting level is indented by five spaces. The importers
        ' do not see this whitespace because they act only on Element and EndElement nodes and on
        ' ReadString text.
        xmlWriter.Indentation = 5

        ' WriteStartDocument is not called, so the output starts directly with the root element
        ' and has no XML declaration; XmlTextReader reads it without one.
        xmlWriter.WriteStartElement("IXNOTRO2004")

        If req.ExportCategories = True Then
            WriteCategories(xmlWriter)
        End If

        ' Properties and types are both governed by the single ExportProductTypes flag. The
        ' importer links types to properties through the property translator built in its first
        ' pass, so it does not rely on this relative order in the document.
        If req.ExportProductTypes = True Then
            WriteProductProperties(xmlWriter)
            WriteProductTypes(xmlWriter)
        End If

        If req.ExportProducts = True Then
            WriteProducts(xmlWriter)
        End If

        ' The Users section is written after the catalog sections. The import reads users in its
        ' first pass wherever they appear in the document.
        If req.ExportUsers = True Then
            WriteUsers(xmlWriter)
        End If

        xmlWriter.WriteEndElement()
        ' Flush and Close push any buffered output into the StringWriter, so reading
        ' GetStringBuilder afterwards returns the whole document.
        xmlWriter.Flush()
        xmlWriter.Close()
        result = stringWriter.GetStringBuilder.ToString
        Return result
    End Function

    '
    ' Categories
    '
    Private Shared Sub WriteCategories(ByRef x As XmlTextWriter)
        ' The Categories element is written even when there are no rows. An empty catalog
        ' therefore gives a self-closing Categories element, which RunImport detects through
        ' IsEmptyElement and skips.
        x.WriteStartElement("Categories")
        Dim dt As DataTable
        dt = CatalogServices.Categories.ListAllCategories
        ' A Nothing table and an empty table are treated alike: nothing is written between the
        ' start and end tags.
        If (dt Is Nothing) = False AndAlso dt.Rows.Count > 0 Then
            For i As Integer = 0 To dt.Rows.Count - 1
                WriteSingleCategory(x, dt.Rows(i))
            Next
        End If
        x.WriteEndElement()
    End Sub

    Private Shared Sub WriteSingleCategory(ByRef x As XmlTextWriter, ByVal dr As DataRow)
        x.WriteStartElement("Category")
        ' Each column is passed as the row's Object value, and Visual Basic converts it to the
        ' String that WriteElementString takes. Every listed column must exist in the table, or
        ' the DataRow indexer throws.
        x.WriteElementString("ID", dr("ID"))
        x.WriteElementString("Name", dr("Name"))
        x.WriteElementString("Description", dr("Description"))
        ' ParentID holds the source catalog's category ID. On import it is first stored as read,
        ' then remapped by TranslateParentCategoryIDs once all categories exist.
        x.WriteElementString("ParentID", dr("ParentID"))
        x.WriteElementString("MetaTitle", dr("MetaTitle"))
        x.WriteElementString("MetaKeywords", dr("MetaKeywords"))
        x.WriteElementString("MetaDescription", dr("MetaDescription"))
        x.WriteElementString("ImageURL", dr("ImageURL"))
        x.WriteElementString("BannerImageURL", dr("BannerImageURL"))
        x.WriteElementString("ShowTitle", dr("ShowTitle"))
        x.WriteElementString("ShowDescription", dr("ShowDescription"))
        x.WriteElementString("DisplayType", dr("DisplayType"))
        x.WriteElementString("SourceType", dr("SourceType"))
        x.WriteElementString("GridColumns", dr("GridColumns"))
        x.WriteElementString("GridRows", dr("GridRows"))
        x.WriteElementString("ListSize", dr("ListSize"))
        x.WriteElementString("DetailListSize", dr("DetailListSize"))
        x.WriteElementString("PriceRangeLow", dr("PriceRangeLow"))
        x.WriteElementString("PriceRangeHigh", dr("PriceRangeHigh"))
        x.WriteElementString("ManufacturerID", dr("ManufacturerID"))
        x.WriteElementString("VendorID", dr("VendorID"))
        x.WriteElementString("TypeID", dr("TypeID"))
        x.WriteElementString("LatestProductCount", dr("LatestProductCount"))
        x.WriteElementString("CustomPageOn", dr("CustomPageOn"))
        x.WriteElementString("CustomPageURL", dr("CustomPageURL"))
        x.WriteElementString("CustomPageNewWindow", dr("CustomPageNewWindow"))
        x.WriteElementString("MenuOffImageURL", dr("MenuOffImageURL"))
        x.WriteElementString("MenuOnImageURL", dr("MenuOnImageURL"))
        ' FeaturedProductID, ManufacturerID, VendorID and TypeID are exported as stored. The
        ' import assigns them back unchanged, without any ID mapping.
        x.WriteElementString("FeaturedProductID", dr("FeaturedProductID"))
        x.WriteElementString("ShowInTopMenu", dr("ShowInTopMenu"))
        x.WriteElementString("Hidden", dr("Hidden"))
        x.WriteEndElement()
    End Sub
    '
    ' Products
    '
    Private Shared Sub WriteProducts(ByRef x As XmlTextWriter)
        Dim dt As DataTable
        ' Unlike Categories, the Products wrapper is left out entirely when the catalog has no
        ' products. Importing such a document then finds no Products element in either product
        ' pass.
        dt = CatalogServices.Products.ListAllProducts
        If (dt Is Nothing) = False AndAlso dt.Rows.Count > 0 Then
            x.WriteStartElement("Products")
            For i As Integer = 0 To dt.Rows.Count - 1
                WriteSingleProduct(x, dt.Rows(i))
            Next
            x.WriteEndElement()
        End If
    End Sub

    ''' <summary>
    ''' Writes one product's scalar columns and then its nested collections, all inside one Product
    ''' element. An element name must match a Case label in ParseSingleProduct for its value to be
    ''' read back.
    ''' </summary>
    Private Shared Sub WriteSingleProduct(ByRef x As XmlTextWriter, ByVal dr As DataRow)
        x.WriteStartElement("Product")
        x.WriteElementString("ID", dr("ID"))
        x.WriteElementString("ProductName", dr("ProductName"))
        x.WriteElementString("ProductTypeID", XmlConvert.ToInt32(dr("ProductTypeID")))
        x.WriteElementString("ListPrice", XmlConvert.ToDouble(dr("ListPrice")))
        x.WriteElementString("SitePrice", XmlConvert.ToDouble(dr("SitePrice")))
        x.WriteElementString("SiteCost", XmlConvert.ToDouble(dr("SiteCost")))
        x.WriteElementString("MetaKeywords", dr("MetaKeywords"))
        x.WriteElementString("MetaDescription", dr("MetaDescription"))
        x.WriteElementString("MetaTitle", dr("MetaTitle"))
        x.WriteElementString("TaxExempt", XmlConvert.ToInt32(dr("TaxExempt")))
        x.WriteElementString("TaxClass", XmlConvert.ToInt32(dr("TaxClass")))
        x.WriteElementString("NonShipping", XmlConvert.ToInt32(dr("NonShipping")))
        x.WriteElementString("ShipSeparately", XmlConvert.ToInt32(dr("ShipSeparately")))
        x.WriteElementString("DropShipMode", XmlConvert.ToInt32(dr("DropShipMode")))
        x.WriteElementString("ShippingWeight", XmlConvert.ToDouble(dr("ShippingWeight")))
        x.WriteElementString("ShippingLength", XmlConvert.ToDouble(dr("ShippingLength")))
        x.WriteElementString("ShippingWidth", XmlConvert.ToDouble(dr("ShippingWidth")))
        x.WriteElementString("ShippingHeight", XmlConvert.ToDouble(dr("ShippingHeight")))
        x.WriteElementString("Status", XmlConvert.ToInt32(dr("Status")))
        x.WriteElementString("ImageFileSmall", dr("ImageFileSmall"))
        x.WriteElementString("ImageFileMedium", dr("ImageFileMedium"))
        ' CreationDate goes through the default Object-to-String conversion, and the import reads
        ' it back with CDate. Both ends therefore depend on the same culture's date text format.
        x.WriteElementString("CreationDate", dr("CreationDate"))
        x.WriteElementString("MinimumQty", XmlConvert.ToInt32(dr("MinimumQty")))
        x.WriteElementString("ParentID", dr("ParentID"))
        x.WriteElementString("VariantDisplayMode", XmlConvert.ToInt32(dr("VariantDisplayMode")))
        x.WriteElementString("InventoryAvailableQty", XmlConvert.ToInt32(dr("InventoryAvailableQty")))
        x.WriteElementString("InventoryLowStockNotice", XmlConvert.ToInt32(dr("InventoryLowStockNotice")))
        x.WriteElementString("InventoryStatus", XmlConvert.ToInt32(dr("InventoryStatus")))
        x.WriteElementString("InventoryNotAvailableStatus", XmlConvert.ToInt32(dr("InventoryNotAvailableStatus")))
        x.WriteElementString("InventoryNotAvailableMessage", dr("InventoryNotAvailableMessage"))
        x.WriteElementString("ShortDescription", dr("ShortDescription"))
        x.WriteElementString("LongDescription", dr("LongDescription"))
        x.WriteElementString("ManufacturerID", XmlConvert.ToInt32(dr("ManufacturerID")))
        x.WriteElementString("VendorID", XmlConvert.ToInt32(dr("VendorID")))
        x.WriteElementString("GiftWrapAllowed", XmlConvert.ToInt32(dr("GiftWrapAllowed")))
        ' Each child writer gets the product's ID and queries its own table, so every product
        ' costs one catalog query per child collection. The call order here sets the order of the
        ' child sections inside Product.
        WriteProductPropertyValues(x, dr("ID"))
        WriteProductVolumeDiscounts(x, dr("ID"))
        WriteProductFiles(x, dr("ID"))
        WriteProductImages(x, dr("ID"))
        WriteProductReviews(x, dr("ID"))
        ' RelatedItems and ProductInventoryKeys are read past in import pass 1 and consumed only
        ' in the last pass, after every product in the document has been created.
        WriteRelatedItems(x, dr("ID"))
        WriteProductCategoryLinks(x, dr("ID"))
        WriteProductInventoryKeys(x, dr("ID"))
        WriteProductChoices(x, dr("ID"))
        x.WriteEndElement()
    End Sub

    ''' <summary>
    ''' PropertyID refers to the source catalog's property. The import keeps a value only when that
    ''' ID is in its property translator.
    ''' </summary>
    Private Shared Sub WriteProductPropertyValues(ByRef x As XmlTextWriter, ByVal productID As String)
        Dim dt As DataTable = CatalogServices.Products.GetAllPropertyValues(productID)
        If (dt Is Nothing) = False AndAlso dt.Rows.Count > 0 Then
            x.WriteStartElement("ProductPropertyValues")
            For i As Integer = 0 To dt.Rows.Count - 1
                x.WriteStartElement("ProductPropertyValue")
                x.WriteElementString("ProductID", dt.Rows(i)("ProductID"))
                x.WriteElementString("PropertyID", dt.Rows(i)("PropertyID"))
                x.WriteElementString("PropertyValue", dt.Rows(i)("PropertyValue"))
                x.WriteEndElement() ' ProductPropertyValue
            Next
            x.WriteEndElement() ' ProductPropertyValues
        End If
    End Sub

    Private Shared Sub WriteProductVolumeDiscounts(ByRef x As XmlTextWriter, ByVal productID As String)
        ' The discounts come back as a DataSet and only its first table is read. A missing DataSet
        ' leaves the empty new DataTable in place, so the row check writes nothing.
        Dim ds As DataSet = CatalogServices.ProductVolumeDiscounts.GetForProduct(productID)
        Dim dt As New DataTable
        If (ds Is Nothing) = False AndAlso ds.Tables.Count > 0 Then dt = ds.Tables(0)
        If (dt Is Nothing) = False AndAlso dt.Rows.Count > 0 Then
            x.WriteStartElement("ProductVolumeDiscounts")
            For i As Integer = 0 To dt.Rows.Count - 1
                x.WriteStartElement("ProductVolumeDiscount")
                ' ID and ProductID are written but not used on import; only Qty and Price reach
                ' ProductVolumeDiscounts.CreateNew.
                x.WriteElementString("ID", dt.Rows(i)("ID"))
                x.WriteElementString("ProductID", dt.Rows(i)("ProductID"))
                x.WriteElementString("Qty", dt.Rows(i)("Qty"))
                x.WriteElementString("Price", dt.Rows(i)("Price"))
                x.WriteEndElement()
            Next
            x.WriteEndElement() ' ProductVolumeDiscounts
        End If
    End Sub

    Private Shared Sub WriteProductFiles(ByRef x As XmlTextWriter, ByVal productID As String)
        ' Only the download record's fields are written here, not file contents.
        Dim dt As DataTable = CatalogServices.Files.GetDownloadsForProduct(productID)
        If (dt Is Nothing) = False AndAlso dt.Rows.Count > 0 Then
            x.WriteStartElement("ProductFiles")
            For i As Integer = 0 To dt.Rows.Count - 1
                x.WriteStartElement("ProductFile")
                ' On import FileName and Title are passed to AddNewFileDownload, which makes a
                ' new FileID.
                x.WriteElementString("FileID", dt.Rows(i)("FileID"))
                x.WriteElementString("ProductID", dt.Rows(i)("ProductID"))
                x.WriteElementString("AvailableMinutes", dt.Rows(i)("AvailableMinutes"))
                x.WriteElementString("MaxDownloads", dt.Rows(i)("MaxDownloads"))
                x.WriteElementString("FileName", dt.Rows(i)("FileName"))
                x.WriteElementString("Title", dt.Rows(i)("Title"))
                x.WriteEndElement() '  ProductFile
            Next
            x.WriteEndElement() ' ProductFiles
        End If
    End Sub

    Private Shared Sub WriteProductImages(ByRef x As XmlTextWriter, ByVal productID As String)
        ' These are additional images only; ImageFileSmall and ImageFileMedium travel as product
        ' fields. ImageID is written, but the import does not read it.
        Dim dt As DataTable = CatalogServices.Products.GetAdditionalImagesForProduct(productID)
        If (dt Is Nothing) = False AndAlso dt.Rows.Count > 0 Then
            x.WriteStartElement("ProductImages")
            For i As Integer = 0 To dt.Rows.Count - 1
                x.WriteStartElement("ProductImage")
                x.WriteElementString("ImageID", dt.Rows(i)("ImageID"))
                x.WriteElementString("ProductID", dt.Rows(i)("ProductID"))
                x.WriteElementString("FileName", dt.Rows(i)("FileName"))
                x.WriteElementString("Caption", dt.Rows(i)("Caption"))
                x.WriteEndElement() '  ProductImage
            Next
            x.WriteEndElement() ' ProductImages
        End If
    End Sub

    Private Shared Sub WriteProductReviews(ByRef x As XmlTextWriter, ByVal productID As String)
        ' GetForProduct is called with True as its second argument. The rows it returns are
        ' written with their UserID, which the import stores without remapping.
        Dim ds As DataSet = CatalogServices.ProductReviews.GetForProduct(productID, True)
        Dim dt As New DataTable
        If (ds Is Nothing) = False AndAlso ds.Tables.Count > 0 Then dt = ds.Tables(0)
        If (dt Is Nothing) = False AndAlso dt.Rows.Count > 0 Then
            x.WriteStartElement("ProductReviews")
            For i As Integer = 0 To dt.Rows.Count - 1
                x.WriteStartElement("ProductReview")
                x.WriteElementString("ID", dt.Rows(i)("ID"))
                x.WriteElementString("UserID", dt.Rows(i)("UserID"))
                x.WriteElementString("ProductID", dt.Rows(i)("ProductID"))
                x.WriteElementString("ReviewDate", dt.Rows(i)("ReviewDate"))
                x.WriteElementString("Rating", dt.Rows(i)("Rating"))
                x.WriteElementString("Karma", dt.Rows(i)("Karma"))
                x.WriteElementString("Description", dt.Rows(i)("Description"))
                x.WriteElementString("Approved", dt.Rows(i)("Approved"))
                x.WriteEndElement() '  ProductReview
            Next
            x.WriteEndElement() ' ProductReviews
        End If
    End Sub

    Private Shared Sub WriteRelatedItems(ByRef x As XmlTextWriter, ByVal productID As String)
        Dim dt As DataTable = CatalogServices.Products.GetRelatedItems(productID)
        If (dt Is Nothing) = False AndAlso dt.Rows.Count > 0 Then
            x.WriteStartElement("RelatedItems")
            For i As Integer = 0 To dt.Rows.Count - 1
                x.WriteStartElement("RelatedItem")
                ' ID1 repeats the exporting product's ID, ID2 is the related product's ID, and
                ' Name is its ProductName. The last import pass uses ID1 and ID2 as written and
                ' ignores Name.
                x.WriteElementString("ID1", productID)
                x.WriteElementString("ID2", dt.Rows(i)("ID"))
                x.WriteElementString("Name", dt.Rows(i)("ProductName"))
                x.WriteEndElement() ' RelatedItem
            Next
            x.WriteEndElement() ' RelatedItems
        End If
    End Sub

    Private Shared Sub WriteProductCategoryLinks(ByRef x As XmlTextWriter, ByVal productID As String)
        Dim dt As DataTable = CatalogServices.Products.GetCategories(productID)
        If (dt Is Nothing) = False AndAlso dt.Rows.Count > 0 Then
            x.WriteStartElement("CategoryLinks")
            For i As Integer = 0 To dt.Rows.Count - 1
                x.WriteStartElement("CategoryLink")
                x.WriteElementString("ProductID", productID)
                ' CategoryID is the source catalog's ID. CategoryName is for reading only; the
                ' import reads just CategoryID.
                x.WriteElementString("CategoryID", dt.Rows(i)("ID"))
                x.WriteElementString("CategoryName", dt.Rows(i)("Name"))
                x.WriteEndElement() '  CategoryLink
            Next
            x.WriteEndElement() ' CategoryLinks
        End If
    End Sub

    Private Shared Sub WriteProductInventoryKeys(ByRef x As XmlTextWriter, ByVal productID As String)
        ' Shared by ExportXML and InventoryXML.ExportInventoryXML, so changing an element name
        ' here changes both formats and must be matched in both importers.
        Dim dt As DataTable = CatalogServices.ProductInventory.GetInventoryForProductAsDataTable(productID)
        If (dt Is Nothing) = False AndAlso dt.Rows.Count > 0 Then
            x.WriteStartElement("ProductInventoryKeys")
            For i As Integer = 0 To dt.Rows.Count - 1
                x.WriteStartElement("ProductInventoryKey")
                x.WriteElementString("ProductID", productID)
                ' InventoryKey is written in its stored hyphen-separated form of choice item IDs.
                ' The full import rewrites those IDs through the choice item translator, while the
                ' inventory-level import uses the key as written.
                x.WriteElementString("InventoryKey", dt.Rows(i)("InventoryKey"))
                x.WriteElementString("Qty", dt.Rows(i)("Qty"))
                x.WriteEndElement() '  ProductInventoryKey
            Next
            x.WriteEndElement() ' ProductInventoryKeys
        End If
    End Sub

    Private Shared Sub WriteProductChoices(ByRef x As XmlTextWriter, ByVal productID As String)
        ' Choices arrive as objects rather than a DataTable, so the loop walks the array directly
        ' and writes each choice's Items as a nested ProductChoiceItems list.
        Dim manyChoices As Catalog.ProductChoice() = CatalogServices.ProductChoices.GetChoicesForProduct(productID)
        If (manyChoices Is Nothing) = False AndAlso manyChoices.Length > 0 Then
            x.WriteStartElement("ProductChoices")
            For Each choice As Catalog.ProductChoice In manyChoices
                x.WriteStartElement("ProductChoice")
                x.WriteElementString("ID", choice.ID)
                x.WriteElementString("PropertyName", choice.PropertyName)
                x.WriteElementString("DisplayName", choice.DisplayName)
                ' TypeCode is an enumeration written as its Integer value, which
                ' ParseSingleProductChoice casts back with CType.
                x.WriteElementString("TypeCode", Convert.ToInt32(choice.TypeCode))
                ' Booleans are written as 1 or 0. On import, CBool turns the text "1" into True
                ' and "0" into False.
                If choice.IsShared = True Then
                    x.WriteElementString("Shared", 1)
                Else
                    x.WriteElementString("Shared", 0)
                End If
                x.WriteElementString("TextRows", choice.TextRows)
                x.WriteElementString("TextColumns", choice.TextColumns)
                If choice.TextWrap = True Then
                    x.WriteElementString("TextWrap", 1)
                Else
                    x.WriteElementString("TextWrap", 0)
                End If
                x.WriteElementString("Html", choice.Html)
                ' A choice with no items writes no ProductChoiceItems element;
                ' ParseSingleProductChoice then builds a zero-length Items array.
                If choice.Items Is Nothing = False AndAlso choice.Items.Length > 0 Then
                    x.WriteStartElement("ProductChoiceItems")
                    For i As Integer = 0 To choice.Items.Length - 1
                        x.WriteStartElement("ProductChoiceItem")
                        ' These are the source catalog's item IDs, and inventory keys are built
                        ' from them. That is why pass 1 of the import records old-to-new item IDs.
                        x.WriteElementString("ID", choice.Items(i).ID)
                        x.WriteElementString("ChoiceID", choice.Items(i).ChoiceID)
                        x.WriteElementString("DisplayText", choice.Items(i).DisplayText)
                        x.WriteElementString("DisplayValue", choice.Items(i).DisplayValue)
                        x.WriteElementString("SortOrder", choice.Items(i).SortOrder)
                        If choice.Items(i).Selected = True Then
                            x.WriteElementString("Selected", 1)
                        Else
                            x.WriteElementString("Selected", 0)
                        End If
                        x.WriteElementString("ImageURL", choice.Items(i).ImageURL)
                        x.WriteElementString("PriceAdjustment", choice.Items(i).PriceAdjustment)
                        x.WriteElementString("CostAdjustment", choice.Items(i).CostAdjustment)
                        x.WriteEndElement() '  ProductChoiceItem
                    Next
                    x.WriteEndElement() '  ProductChoiceItems
                End If
                x.WriteEndElement() '  ProductChoice
            Next
            x.WriteEndElement() ' ProductChoices
        End If
    End Sub
    '
    ' Product Properties
    '
    Private Shared Sub WriteProductProperties(ByRef x As XmlTextWriter)
        Dim dt As DataTable
        ' The ProductProperties element is left out when the table has no rows.
        dt = CatalogServices.ProductProperties.ListProductProperties
        If dt.Rows.Count > 0 Then
            x.WriteStartElement("ProductProperties")
            For i As Integer = 0 To dt.Rows.Count - 1
                WriteSingleProductProperty(x, dt.Rows(i))
            Next
            x.WriteEndElement()
        End If
    End Sub

    Private Shared Sub WriteSingleProductProperty(ByRef x As XmlTextWriter, ByVal dr As DataRow)
        x.WriteStartElement("ProductProperty")
        x.WriteElementString("ID", dr("ID"))
        x.WriteElementString("PropertyName", dr("PropertyName"))
        x.WriteElementString("DisplayName", dr("DisplayName"))
        x.WriteElementString("DisplayOnSite", dr("DisplayOnSite"))
        x.WriteElementString("DisplayToDropShipper", dr("DisplayToDropShipper"))
        x.WriteElementString("TypeCode", dr("TypeCode"))
        x.WriteElementString("DefaultValue", dr("DefaultValue"))
        x.WriteElementString("CultureCode", dr("CultureCode"))
        '
        ' Write choices for the property
        Dim dt As DataTable = CatalogServices.ProductProperties.GetChoices(dr("ID"))
        ' Choices are nested inside their property so the import can attach them after the
        ' property gets its new ID. Only ChoiceName is read back.
        If (dt Is Nothing) = False AndAlso dt.Rows.Count > 0 Then
            x.WriteStartElement("ProductPropertyChoices")
            For i As Integer = 0 To dt.Rows.Count - 1
                x.WriteStartElement("ProductPropertyChoice")
                x.WriteElementString("ID", dt.Rows(i)("ID"))
                x.WriteElementString("PropertyID", dt.Rows(i)("PropertyID"))
                x.WriteElementString("ChoiceName", dt.Rows(i)("ChoiceName"))
                x.WriteElementString("SortOrder", dt.Rows(i)("SortOrder"))
                x.WriteEndElement()
            Next
            x.WriteEndElement()
        End If

        x.WriteEndElement()
    End Sub

    '
    ' Product Types
    '
    Private Shared Sub WriteProductTypes(ByRef x As XmlTextWriter)
        Dim dt As DataTable
        dt = CatalogServices.ProductTypes.ListProductTypes
        If (dt Is Nothing) = False AndAlso dt.Rows.Count > 0 Then
            x.WriteStartElement("ProductTypes")
            For i As Integer = 0 To dt.Rows.Count - 1
                WriteSingleProductType(x, dt.Rows(i))
            Next
            x.WriteEndElement()
        End If
    End Sub

    Private Shared Sub WriteSingleProductType(ByRef x As XmlTextWriter, ByVal dr As DataRow)
        x.WriteStartElement("ProductType")
        x.WriteElementString("ID", dr("ID"))
        x.WriteElementString("ProductTypeName", dr("ProductTypeName"))
        '
        ' properties of the Type
        Dim dt As DataTable = CatalogServices.ProductTypes.GetCurrentPropertiesAsDataTable(dr("ID"))
        ' Each ProductTypeProperty pairs this type's ID with a property ID and SortOrder. The
        ' import reads only ProductPropertyID and adds the properties in document order.
        If (dt Is Nothing) = False AndAlso dt.Rows.Count > 0 Then
            x.WriteStartElement("ProductTypeProperties")
            For i As Integer = 0 To dt.Rows.Count - 1
                x.WriteStartElement("ProductTypeProperty")
                x.WriteElementString("ProductTypeID", dr("ID"))
                x.WriteElementString("ProductPropertyID", dt.Rows(i)("ID"))
                x.WriteElementString("SortOrder", dt.Rows(i)("SortOrder"))
                x.WriteEndElement() ' ProductTypeProperty
            Next
            x.WriteEndElement() ' ProductTypeProperties
        End If
        x.WriteEndElement() ' ProductType
    End Sub

    '
    ' Users
    '
    Private Shared Sub WriteUsers(ByRef x As XmlTextWriter)
        x.WriteStartElement("Users")
        ' Users are listed as a DataSet, and each row is converted to a UserAccount before
        ' writing, so the values come from the account object rather than from raw columns.
        Dim ds As DataSet = MembershipServices.ListAllUsers()
        If (ds Is Nothing) = False AndAlso ds.Tables.Count > 0 Then
            For i As Integer = 0 To ds.Tables(0).Rows.Count - 1
                WriteSingleUser(x, ds.Tables(0).Rows(i))
            Next
        End If
        x.WriteEndElement()
    End Sub

    Private Shared Sub WriteSingleUser(ByRef x As XmlTextWriter, ByVal dr As DataRow)
        ' A row that ConvertUserDataRowToUserAccount turns into Nothing is left out of the
        ' document.
        Dim u As Membership.UserAccount = MembershipServices.ConvertUserDataRowToUserAccount(dr)
        If (u Is Nothing) = False Then
            x.WriteStartElement("User")
            x.WriteElementString("Comment", u.Comment)
            ' CreationDate and LastLoginDate are written as long date strings, with the date only
            ' and no time. ParseSingleUser reads neither of them, nor the ID.
            x.WriteElementString("CreationDate", u.CreationDateUTC.ToLongDateString)
            x.WriteElementString("Email", u.Email)
            x.WriteElementString("FirstName", u.FirstName)
            x.WriteElementString("LastName", u.LastName)
            x.WriteElementString("ID", u.ID)
            x.WriteElementString("LastLoginDate", u.LastLoginDateUTC.ToLongDateString)
            ' Password and Salt are copied as stored on the account. The import writes them back
            ' through UpdateUser after creating the user.
            x.WriteElementString("Password", u.Password)
            x.WriteElementString("PasswordHint", u.PasswordHint)
            x.WriteElementString("PricingLevel", u.PricingLevel)
            x.WriteElementString("Salt", u.Salt)
            x.WriteElementString("TaxExempt", u.TaxExempt)
            x.WriteElementString("UserName", u.UserName)
            ' The address collection writes itself into the same writer. ParseSingleUser looks for
            ' it as an AddressBook element with Address children.
            u.Addresses.ToXmlString(x)
            x.WriteEndElement() '  User
        End If
    End Sub

#End Region

#Region "Import Implementation"

    ''' <summary>
    ''' Runs the import as four separate reads of req.xml, each with a new reader, so dependency
    ''' order comes from the sequence of passes rather than from the order of sections in the
    ''' document. Translators filled in one pass are read by later ones.
    ''' </summary>
    Private Shared Function RunImport(ByVal req As DataTransfer.XMLImportRequest) As Boolean
        Dim result As Boolean = False

        ' When ClearOldCategories is set, all existing categories are deleted before any are
        ' created. Products, properties, types and users are not cleared here, so imported ones
        ' are added alongside existing records.
        If req.ClearOldCategories = True Then
            CatalogServices.Categories.DeleteAllCategoriesFromSite()
        End If

        '  this translator table will be used to map old ID values to the new
        ' site ID values.
        Dim categoryTranslator As New Hashtable
        ' Keys are the document's Integer IDs and values are the new IDs. Hashtable matches keys
        ' with Equals, so lookups must use boxed Integers, not strings, to find an entry.
        Dim propertyTranslator As New Hashtable
        Dim typeTranslator As New Hashtable
        ' choiceIdTranslator holds only shared choices, keyed by old choice ID, so a shared choice
        ' met again on a later product is linked rather than duplicated. choiceItemTranslator maps
        ' old choice item IDs and feeds inventory-key translation in the last pass.
        Dim choiceIdTranslator As New Hashtable
        Dim choiceItemTranslator As New Hashtable

        ' Importing must be done in the correct order
        ' 1: Categories
        ' 2: Users
        ' 3: Product Properties
        ' 4: ProductTypes
        ' 5: Products - Pass 1
        ' 6: Products - Pass 2

        '
        'First - Import the categories
        Dim xcat As New IO.StringReader(req.xml)
        Dim xr As New XmlTextReader(xcat)
        ' A Nothing resolver stops the reader from fetching external resources, such as a DTD
        ' named in the document.
        xr.XmlResolver = Nothing
        ' Pass 1 handles three sections that need no translator from another section, so they are
        ' created in whatever order they appear in the document.
        While xr.Read
            If xr.NodeType = XmlNodeType.Element Then
                Select Case xr.Name
                    Case "Categories"
                        ' A self-closing Categories element has no end tag, so it is skipped here
                        ' instead of being handed to ParseCategories, which reads until that end
                        ' tag.
                        If xr.IsEmptyElement = False Then ParseCategories(xr, categoryTranslator)
                    Case "ProductProperties"
                        ParseProperties(xr, propertyTranslator)
                    Case "Users"
                        ParseUsers(xr)
                    Case Else
                End Select
            End If
        End While

        '
        ' Import product types
        Dim xProperty As New IO.StringReader(req.xml)
        ' Pass 2 starts again from the beginning so product types are created only after every
        ' imported property has an entry in propertyTranslator.
        Dim xReader As New XmlTextReader(xProperty)
        xReader.XmlResolver = Nothing
        While xReader.Read = True
            If xReader.NodeType = XmlNodeType.Element Then
                Select Case xReader.Name
                    Case "ProductTypes"
                        ParseProductTypes(xReader, typeTranslator, propertyTranslator)
                    Case Else
                End Select
            End If
        End While
        ' Now, import the Products 
        ' This is a TWO pass import... Inventory key and related 
        ' item information is not available during the 
        ' first pass when the product is created. This information
        ' is saved in local objects for creating the relationships
        ' in the second pass.
        Dim xp As New IO.StringReader(req.xml)
        ' Pass 3 creates products and their dependent records. It needs the type, property and
        ' category translators, and it fills the two choice translators.
        Dim xxr As New XmlTextReader(xp)
        xxr.XmlResolver = Nothing
        While xxr.Read
            If xxr.NodeType = XmlNodeType.Element Then
                Select Case xxr.Name
                    Case "Products"
                        ' pass 1
                        ParseProducts(xxr, typeTranslator, propertyTranslator, categoryTranslator, choiceIdTranslator, choiceItemTranslator)
                    Case Else
                End Select
            End If
        End While

        Dim xpass2 As New IO.StringReader(req.xml)
        ' The last pass runs after every product exists, so related-item links can be made to any
        ' product and inventory keys can use item IDs created for any product.
        Dim xxr2 As New XmlTextReader(xpass2)
        xxr2.XmlResolver = Nothing
        While xxr2.Read
            If xxr2.NodeType = XmlNodeType.Element Then
                Select Case xxr2.Name
                    Case "Products"
                        ' pass 2
                        ParseProductsPass2(xxr2, choiceItemTranslator)
                    Case Else
                End Select
            End If
        End While

        ' Release memory and get ready to exit
        categoryTranslator = Nothing
        propertyTranslator = Nothing
        typeTranslator = Nothing
        ' Reaching this line means no pass threw. True is returned however many records a catalog
        ' service declined to create.
        result = True

        Return result
    End Function

    '----------------------------------------------------------------------
    ' Description:
    '   Parses <Categories> elements.
    ' Parameters:
    '   x               XMLReader
    '   translator      Translation table for old IDs to new IDs
    '----------------------------------------------------------------------
    Private Shared Sub ParseCategories(ByRef x As XmlTextReader, ByRef translator As Hashtable)
        ' Starts at 0 and is set by ParseSingleCategory to the ID of the first category created;
        ' it is still 0 after the loop if none was created.
        Dim firstNewCategoryID As Integer = 0
        While x.Read = True
            ' The Categories end tag triggers the parent fix-up, so it runs once, after every
            ' category in the section has been created and recorded in the translator.
            If x.NodeType = XmlNodeType.EndElement And x.Name = "Categories" Then
                '
                ' Leaving Categories section..
                ' Translate the Parent Category IDs so we don't break the hierarchy relationships
                TranslateParentCategoryIDs(translator, firstNewCategoryID)
                Exit While
            End If
            If x.NodeType = XmlNodeType.Element And x.Name = "Category" Then
                '
                ' Start of an individual category, parse it
                ParseSingleCategory(x, translator, firstNewCategoryID)
            End If
        End While
    End Sub

    '----------------------------------------------------------------------
    ' Description:
    '   Parses one <Category> element.
    ' Parameters:
    '   x               XMLReader
    '   translator      Translation table for old IDs to new IDs
    '----------------------------------------------------------------------
    Private Shared Sub ParseSingleCategory(ByRef x As XmlTextReader, ByRef translator As Hashtable, ByRef firstID As Integer)
        ' Collects child elements into a new Category until the Category end tag, then creates it.
        ' The reader is left on that end tag, so ParseCategories continues with the next sibling.
        Dim oCategory As New Catalog.Category
        Dim oldCategoryID As Integer = 0
        While x.Read = True
            If x.NodeType = XmlNodeType.EndElement And x.Name = "Category" Then
                ' leaving Category section.. add category to database
                '
                ' Save the new category to the database.. get new ID in Return Param
                If CatalogServices.Categories.CreateNewCategory(oCategory) = True Then
                    ' firstID is ByRef, so the first successful create reports its ID back to
                    ' ParseCategories, and later calls leave the value alone.
                    If firstID = 0 Then firstID = oCategory.ID
                    '
                    ' Add new ID to translator so we can set parent relationships later
                    translator.Add(oldCategoryID, oCategory.ID)
                End If
                '
                ' exit to read loop for next "Category" element
                Exit While
            End If
            If x.NodeType = XmlNodeType.Element Then
                Select Case x.Name
                    Case "ID"
                        ' ID is read without an IsEmptyElement check, and CInt of empty or
                        ' non-numeric text throws, so every Category needs a numeric ID.
                        oldCategoryID = CInt(x.ReadString)
                    Case "Name"
                        ' The IsEmptyElement guards matter because ReadString on a self-closing
                        ' element returns an empty string, which CInt, CDec and CBool reject. Text
                        ' fields simply keep their defaults.
                        If x.IsEmptyElement = False Then oCategory.Name = x.ReadString
                    Case "Description"
                        If x.IsEmptyElement = False Then oCategory.Description = x.ReadString
                    Case "ParentID"
                        If x.IsEmptyElement = False Then oCategory.ParentID = CInt(x.ReadString)
                    Case "MetaTitle"
                        If x.IsEmptyElement = False Then oCategory.MetaTitle = x.ReadString
                    Case "MetaKeywords"
                        If x.IsEmptyElement = False Then oCategory.MetaKeywords = x.ReadString
                    Case "MetaDescription"
                        If x.IsEmptyElement = False Then oCategory.MetaDescription = x.ReadString
                    Case "ImageURL"
                        If x.IsEmptyElement = False Then oCategory.ImageURL = x.ReadString
                    Case "BannerImageURL"
                        If x.IsEmptyElement = False Then oCategory.BannerImageURL = x.ReadString
                    Case "ShowTitle"
                        ' CBool accepts True/False text as well as numeric text, where any nonzero
                        ' number becomes True.
                        If x.IsEmptyElement = False Then oCategory.ShowTitle = CBool(x.ReadString)
                    Case "ShowDescription"
                        If x.IsEmptyElement = False Then oCategory.ShowDescription = CBool(x.ReadString)
                    Case "DisplayType"
                        ' Enumerations travel as integers. CType does not check that the integer
                        ' is a defined member of the enumeration.
                        If x.IsEmptyElement = False Then oCategory.DisplayType = CType(CInt(x.ReadString), Catalog.CategoryDisplayType)
                    Case "SourceType"
                        If x.IsEmptyElement = False Then oCategory.SourceType = CType(CInt(x.ReadString), Catalog.CategorySourceType)
                    ' DisplaySortOrder is accepted but ignored, and WriteSingleCategory does not
                    ' write it.
                    Case "DisplaySortOrder"
                        ' skip - obsolete
                    Case "GridColumns"
                        If x.IsEmptyElement = False Then oCategory.GridColumns = CInt(x.ReadString)
                    Case "GridRows"
                        If x.IsEmptyElement = False Then oCategory.GridRows = CInt(x.ReadString)
                    Case "ListSize"
                        If x.IsEmptyElement = False Then oCategory.ListSize = CInt(x.ReadString)
                    Case "DetailListSize"
                        If x.IsEmptyElement = False Then oCategory.DetailListSize = CInt(x.ReadString)
                    Case "PriceRangeLow"
                        ' CDec and CInt parse with the current culture, and the export formats
                        ' with it too, so decimal values round-trip when both ends use the same
                        ' culture.
                        If x.IsEmptyElement = False Then oCategory.PriceRangeLow = CDec(x.ReadString)
                    Case "PriceRangeHigh"
                        If x.IsEmptyElement = False Then oCategory.PriceRangeHigh = CDec(x.ReadString)
                    Case "ManufacturerID"
                        If x.IsEmptyElement = False Then oCategory.ManufacturerID = CInt(x.ReadString)
                    Case "VendorID"
                        If x.IsEmptyElement = False Then oCategory.VendorID = CInt(x.ReadString)
                    Case "TypeID"
                        If x.IsEmptyElement = False Then oCategory.TypeID = CInt(x.ReadString)
                    Case "LatestProductCount"
                        If x.IsEmptyElement = False Then oCategory.LatestProductCount = CInt(x.ReadString)
                    Case "CustomPageOn"
                        If x.IsEmptyElement = False Then oCategory.CustomPageOn = CBool(x.ReadString)
                    Case "CustomPageURL"
                        If x.IsEmptyElement = False Then oCategory.CustomPageURL = x.ReadString
                    Case "CustomPageNewWindow"
                        If x.IsEmptyElement = False Then oCategory.CustomPageOpenInNewWindow = CBool(x.ReadString)
                    Case "MenuOffImageURL"
                        If x.IsEmptyElement = False Then oCategory.MenuOffImageURL = x.ReadString
                    Case "MenuOnImageURL"
                        If x.IsEmptyElement = False Then oCategory.MenuOnImageURL = x.ReadString
                    Case "FeaturedProductID"
                        ' FeaturedProductID is assigned as text, with no conversion or remapping.
                        If x.IsEmptyElement = False Then oCategory.FeaturedProductID = x.ReadString
                    Case "ShowInTopMenu"
                        If x.IsEmptyElement = False Then oCategory.ShowInTopMenu = CBool(x.ReadString)
                    Case "Hidden"
                        If x.IsEmptyElement = False Then oCategory.Hidden = CBool(x.ReadString)
                    Case Else
                End Select
            End If
        End While
        oCategory = Nothing
        oldCategoryID = 0

    End Sub

    ''' <summary>
    ''' Calls ChangeParentIDs once per translator entry with the old ID, the new ID and the first
    ''' new category ID, and leaves the rewrite of ParentID values to the catalog service. Hashtable
    ''' enumeration order is unspecified, so no call may depend on another having run first.
    ''' </summary>
    Private Shared Sub TranslateParentCategoryIDs(ByRef translator As Hashtable, ByVal startingCategoryID As Integer)
        If (translator Is Nothing) = False Then
            Dim de As IDictionaryEnumerator = translator.GetEnumerator
            While de.MoveNext
                CatalogServices.Categories.ChangeParentIDs(de.Key, de.Value, startingCategoryID)
            End While
            de = Nothing
        End If
    End Sub

    '*************************** Product properties

    Private Shared Sub ParseProperties(ByRef x As XmlTextReader, ByRef translator As Hashtable)
        Dim firstID As Integer = 0
        While x.Read
            ' Stops at the ProductProperties end tag, so the caller's reader resumes after the
            ' section.
            If x.NodeType = XmlNodeType.EndElement And x.Name = "ProductProperties" Then
                Exit While
            End If
            If x.NodeType = XmlNodeType.Element And x.Name = "ProductProperty" Then
                ParseSingleProperty(x, translator, firstID)
            End If
        End While
    End Sub

    ''' <summary>
    ''' Gathers property fields and choice names. At the ProductProperty end tag it creates the
    ''' property, records its new ID, then adds each choice name to it in document order.
    ''' </summary>
    Private Shared Sub ParseSingleProperty(ByRef x As XmlTextReader, ByRef translator As Hashtable, ByRef firstID As Integer)
        Dim oProperty As New Catalog.ProductProperty
        Dim oldID As Integer = 0
        Dim newChoices As New ArrayList
        While x.Read = True
            If x.NodeType = XmlNodeType.EndElement And x.Name = "ProductProperty" Then
                ' CreateNewProductProperty's result replaces oProperty. If it is Nothing, the loop
                ' exits without a translator entry, so types and product values that refer to this
                ' old ID skip it.
                oProperty = CatalogServices.ProductProperties.CreateNewProductProperty(oProperty)
                If (oProperty Is Nothing) = True Then Exit While
                If firstID = 0 Then firstID = oProperty.ID
                '
                ' Add new ID to translator so we can set parent relationships later
                translator.Add(oldID, oProperty.ID)
                ' Add choices for the property.
                For i As Integer = 0 To newChoices.Count - 1
                    ' Choices are added only after creation because AddChoice needs the new
                    ' property ID. Only names are passed, so source choice IDs and SortOrder are
                    ' not carried over.
                    CatalogServices.ProductProperties.AddChoice(oProperty.ID, newChoices(i))
                Next
                '
                ' exit to read loop for next "ProductProperty" element
                Exit While
            End If
            If x.NodeType = XmlNodeType.Element Then
                Select Case x.Name
                    Case "ID"
                        ' Like the category ID, this is converted without an empty check and must
                        ' be numeric.
                        oldID = CInt(x.ReadString)
                    Case "PropertyName"
                        If x.IsEmptyElement = False Then oProperty.PropertyName = x.ReadString
                    Case "DisplayName"
                        If x.IsEmptyElement = False Then oProperty.DisplayName = x.ReadString
                    Case "DisplayOnSite"
                        If x.IsEmptyElement = False Then oProperty.DisplayOnSite = CBool(x.ReadString)
                    Case "DisplayToDropShipper"
                        If x.IsEmptyElement = False Then oProperty.DisplayToDropShipper = CBool(x.ReadString)
                    Case "TypeCode"
                        If x.IsEmptyElement = False Then oProperty.TypeCode = CType(CInt(x.ReadString), Catalog.ProductPropertyType)
                    Case "DefaultValue"
                        If x.IsEmptyElement = False Then oProperty.DefaultValue = x.ReadString
                    Case "CultureCode"
                        If x.IsEmptyElement = False Then oProperty.CultureCode = x.ReadString
                    Case "ProductPropertyChoices"
                        If x.IsEmptyElement = False Then
                            ' The nested parser reads to the ProductPropertyChoices end tag, so
                            ' the choices' own ID elements never reach this Select and overwrite
                            ' oldID.
                            ParsePropertyChoices(x, newChoices)
                        End If
                    Case Else
                End Select
            End If
        End While

        'Clean up
        oProperty = Nothing
        oldID = Nothing
    End Sub

    Private Shared Sub ParsePropertyChoices(ByRef x As XmlTextReader, ByRef choices As ArrayList)
        While x.Read
            If x.NodeType = XmlNodeType.EndElement And x.Name = "ProductPropertyChoices" Then
                Exit While
            End If
            If x.NodeType = XmlNodeType.Element And x.Name = "ProductPropertyChoice" Then
                ParseSinglePropertyChoice(x, choices)
            End If
        End While
    End Sub

    ''' <summary>
    ''' Only ChoiceName is captured, and each ChoiceName element appends one string. A choice
    ''' element without one adds nothing.
    ''' </summary>
    Private Shared Sub ParseSinglePropertyChoice(ByRef x As XmlTextReader, ByRef choices As ArrayList)
        Dim newChoice As String = ""
        While x.Read
            If x.NodeType = XmlNodeType.EndElement And x.Name = "ProductPropertyChoice" Then
                Exit While
            End If
            If x.NodeType = XmlNodeType.Element Then
                Select Case x.Name
                    Case "ChoiceName"
                        newChoice = x.ReadString
                        choices.Add(newChoice)
                End Select
            End If
        End While
    End Sub

    '*************************** Product types

    Private Shared Sub ParseProductTypes(ByRef x As XmlTextReader, ByRef translator As Hashtable, ByRef propertyTranslator As Hashtable)
        While x.Read
            If x.NodeType = XmlNodeType.EndElement And x.Name = "ProductTypes" Then
                Exit While
            End If
            If x.NodeType = XmlNodeType.Element And x.Name = "ProductType" Then
                ParseSingleProductType(x, translator, propertyTranslator)
            End If
        End While
    End Sub

    ''' <summary>
    ''' Collects the type name and its property IDs. At the ProductType end tag it creates the type,
    ''' maps its old ID, then attaches each property whose old ID the property translator knows.
    ''' </summary>
    Private Shared Sub ParseSingleProductType(ByRef x As XmlTextReader, ByRef translator As Hashtable, ByRef propertyTranslator As Hashtable)
        Dim oType As New Catalog.ProductType
        Dim oldID As Integer = 0
        Dim typeProperties As New ArrayList
        While x.Read = True
            If x.NodeType = XmlNodeType.EndElement And x.Name = "ProductType" Then
                oType = CatalogServices.ProductTypes.CreateNewProductType(oType)
                If oType Is Nothing = False Then
                    '
                    '   If the property was not part of the original property import, it could result in a NULL value.
                    translator.Add(oldID, oType.ID)
                    For i As Integer = 0 To typeProperties.Count - 1
                        ' The collected IDs are strings while the translator keys are boxed
                        ' Integers, so Integer.Parse converts them for Contains to match. Example:
                        ' "5" becomes 5, and if 5→42 was recorded in pass 1, property 42 is added
                        ' to the new type.
                        If propertyTranslator.Contains(Integer.Parse(CStr(typeProperties(i)))) = True Then
                            CatalogServices.ProductTypes.AddProperty(oType.ID, CInt(propertyTranslator.Item(Integer.Parse(CStr(typeProperties(i))))))
                        End If
                    Next
                End If
                oType = Nothing
                oldID = 0
                Exit While
            End If
            If x.NodeType = XmlNodeType.Element Then
                Select Case x.Name
                    Case "ID"
                        ' A type whose creation returns Nothing gets no translator entry, so
                        ' products naming its old ID keep that ID in pass 3.
                        oldID = CInt(x.ReadString)
                    Case "ProductTypeName"
                        If x.IsEmptyElement = False Then oType.ProductTypeName = x.ReadString
                    Case "ProductTypeProperties"
                        If x.IsEmptyElement = False Then
                            ParseProductTypeProperties(x, typeProperties)
                        End If
                    Case Else
                End Select
            End If
        End While
    End Sub

    '----------------------------------------------------------------------
    ' Description:
    '   Parse Product type properties
    '----------------------------------------------------------------------
    Private Shared Sub ParseProductTypeProperties(ByRef x As XmlTextReader, ByRef props As ArrayList)
        While x.Read
            If x.NodeType = XmlNodeType.EndElement And x.Name = "ProductTypeProperties" Then
                Exit While
            End If
            If x.NodeType = XmlNodeType.Element And x.Name = "ProductTypeProperty" Then
                ParseSingleProductTypeProperty(x, props)
            End If
        End While
    End Sub

    '----------------------------------------------------------------------
    ' Description:
    '   Parse a single product type property.
    '----------------------------------------------------------------------
    Private Shared Sub ParseSingleProductTypeProperty(ByRef x As XmlTextReader, ByRef props As ArrayList)
        ' Keeps only the ProductPropertyID text. ProductTypeID and SortOrder inside the element
        ' are read past and dropped, so property order follows the document.
        While x.Read
            If x.NodeType = XmlNodeType.EndElement And x.Name = "ProductTypeProperty" Then
                Exit While
            End If
            If x.NodeType = XmlNodeType.Element Then
                Select Case x.Name
                    Case "ProductPropertyID"
                        props.Add(x.ReadString)
                End Select
            End If
        End While
    End Sub

    '*************************** Products

    Private Shared Sub ParseProducts(ByRef x As XmlTextReader, ByRef typeTranslator As Hashtable, ByRef propertyTranslator As Hashtable, ByRef categoryTranslator As Hashtable, ByRef sharedChoiceTranslator As Hashtable, ByRef choiceItemTranslator As Hashtable)
        While x.Read
            If x.NodeType = XmlNodeType.EndElement And x.Name = "Products" Then
                Exit While
            End If
            If x.NodeType = XmlNodeType.Element And x.Name = "Product" Then
                ParseSingleProduct(x, typeTranslator, propertyTranslator, categoryTranslator, sharedChoiceTranslator, choiceItemTranslator)
            End If
        End While
    End Sub

    ''' <summary>
    ''' Reads one Product in pass 1. Scalar fields go onto a new Product, and each child section
    ''' goes to its own parser, which fills a local list. At the Product end tag the product is
    ''' created and every list is written through the catalog services using the new product's ID.
    ''' </summary>
    Private Shared Sub ParseSingleProduct(ByRef x As XmlTextReader, ByRef typeTranslator As Hashtable, ByRef propertyTranslator As Hashtable, ByRef categoryTranslator As Hashtable, ByRef sharedChoiceTranslator As Hashtable, ByRef choiceItemTranslator As Hashtable)
        Dim oProduct As New Catalog.Product
        Dim propertyValues As New ArrayList
        Dim productImages As New ArrayList
        Dim categories As New ArrayList
        Dim productReviews As New ArrayList
        Dim productVolumeDiscounts As New ArrayList
        Dim productFiles As New ArrayList
        Dim choices As New ArrayList
        While x.Read
            If x.NodeType = XmlNodeType.EndElement And x.Name = "Product" Then
                '
                ' Update Product.ProductTypeID
                If typeTranslator.Contains(oProduct.ProductTypeID) = True Then
                    oProduct.ProductTypeID = CInt(typeTranslator.Item(oProduct.ProductTypeID))
                End If
                ' CreateNewProduct's result replaces oProduct. If it is Nothing, none of the
                ' collected child records are created.
                oProduct = CatalogServices.Products.CreateNewProduct(oProduct)
                If (oProduct Is Nothing) = False Then
                    ' create property values
                    For i As Integer = 0 To propertyValues.Count - 1
                        Dim pv As Catalog.ProductPropertyValue = CType(propertyValues(i), Catalog.ProductPropertyValue)
                        ' Values whose property is missing from the translator are dropped, for
                        ' example a property that failed to create in pass 1 or was not in the
                        ' document.
                        If propertyTranslator.Contains(pv.PropertyID) = True Then
                            CatalogServices.Products.SetPropertyValue(oProduct.ID, CInt(propertyTranslator.Item(pv.PropertyID)), pv.PropertyValue)
                        End If
                        pv = Nothing
                    Next
                    propertyValues = Nothing
                    ' create product images
                    For i As Integer = 0 To productImages.Count - 1
                        Dim img As Catalog.ProductImage = CType(productImages(i), Catalog.ProductImage)
                        ' The ProductID read from the document is replaced with the new product's
                        ' ID before the image is created.
                        img.ProductID = oProduct.ID
                        CatalogServices.ProductImages.CreateNewProductImage(img)
                        img = Nothing
                    Next
                    productImages = Nothing
                    ' create category links
                    For i As Integer = 0 To categories.Count - 1
                        ' Known categories are linked by their new ID, converted to a String.
                        ' Unknown ones are linked by the document ID unchanged, as happens when
                        ' categories were not part of this import.
                        If categoryTranslator.Contains(CInt(categories(i))) Then
                            CatalogServices.Products.AddCategoryToProduct(oProduct.ID, CStr(categoryTranslator.Item(CInt(categories(i)))))
                        Else
                            CatalogServices.Products.AddCategoryToProduct(oProduct.ID, CInt(categories(i)))
                        End If
                    Next
                    categories = Nothing
                    ' product reviews
                    For i As Integer = 0 To productReviews.Count - 1
                        ' UserID stays as the document had it. Users get new IDs in pass 1, but no
                        ' user mapping is kept.
                        Dim pr As Catalog.ProductReview = CType(productReviews(i), Catalog.ProductReview)
                        If (pr Is Nothing) = False Then
                            pr.ProductID = oProduct.ID
                            CatalogServices.ProductReviews.CreateNew(pr)
                        End If

                    Next
                    productReviews = Nothing
                    ' Volume discounts
                    For i As Integer = 0 To productVolumeDiscounts.Count - 1
                        Dim pv As Catalog.ProductVolumeDiscount = CType(productVolumeDiscounts(i), Catalog.ProductVolumeDiscount)
                        ' Only Qty and Price carry over; the discount's parsed ID and ProductID
                        ' are not passed.
                        CatalogServices.ProductVolumeDiscounts.CreateNew(oProduct.ID, pv.Qty, pv.Price)
                        pv = Nothing
                    Next
                    productVolumeDiscounts = Nothing
                    ' Product files
                    For i As Integer = 0 To productFiles.Count - 1
                        Dim pf As Catalog.ProductFile = CType(productFiles(i), Catalog.ProductFile)
                        pf.ProductID = oProduct.ID
                        ' The file record gets a new FileID; the file itself is not part of
                        ' this import.
                        CatalogServices.Files.AddNewFileDownload(pf.ProductID, pf.AvailableMinutes, pf.MaxDownloads, pf.FileName, pf.Title)
                        pf = Nothing
                    Next
                    productFiles = Nothing
                    ' Product choices
                    For i As Integer = 0 To choices.Count - 1
                        Dim pc As Catalog.ProductChoice = CType(choices(i), Catalog.ProductChoice)
                        If (pc Is Nothing) = False Then
                            ' oldID keeps the document's choice ID because pc.ID is overwritten
                            ' with -1 and then with the new ID before the shared-choice translator
                            ' is updated.
                            Dim oldID As Integer = pc.ID
                            Dim reassignItemKey As Boolean = False
                            'If choice is shared, see if it's translated, and update the id
                            If pc.IsShared Then
                                ' A shared choice seen on an earlier product is already in the
                                ' translator, so the existing new choice is linked by ID and no
                                ' items are created; its item IDs were recorded when it was first
                                ' created. Example: choice 7 was created as 50 for product A, so
                                ' product B's choice 7 calls AddProductChoiceByID(B, 50).
                                If sharedChoiceTranslator.Contains(pc.ID) = True Then
                                    'AddChoiceByID will copy items to the product
                                    CatalogServices.Products.AddProductChoiceByID(oProduct.ID, Integer.Parse(sharedChoiceTranslator.Item(oldID)))
                                    reassignItemKey = False
                                Else
                                    reassignItemKey = True
                                End If
                            Else
                                reassignItemKey = True
                            End If
                            'If not shared or shared and not yet translated, need to create 
                            'choice and items.
                            If reassignItemKey = True Then
                                pc.ID = -1 'Choice will get a new ID from AddProductChoice
                                ' After a True result, pc.ID is read as the new choice ID, both
                                ' for the translator entry and for each item's ChoiceID.
                                If CatalogServices.Products.AddProductChoice(oProduct.ID, pc) = True Then
                                    'If the choice is shared, and it wasn't already translated, add it to translation table
                                    If pc.IsShared AndAlso Not sharedChoiceTranslator.Contains(oldID) Then
                                        'Add shared choice for item key translation later
                                        sharedChoiceTranslator.Add(oldID, pc.ID)
                                    End If
                                    'Create items
                                    If pc.Items Is Nothing = False Then
                                        ' oldItemID is captured before CreateNew. The translator
                                        ' then stores item.ID as it reads after CreateNew
                                        ' succeeds. A repeated old item ID makes
                                        ' choiceItemTranslator.Add throw.
                                        Dim oldItemID As Integer
                                        For i2 As Integer = 0 To pc.Items.Length - 1
                                            Dim item As Catalog.ProductChoiceItem = pc.Items(i2)
                                            If item Is Nothing = False Then
                                                item.ChoiceID = pc.ID
                                                oldItemID = item.ID
                                                ' A failed item creation leaves no translator entry,
                                                ' so inventory keys that mention that item keep its
                                                ' old ID in the last pass.
                                                If CatalogServices.ProductChoicesItems.CreateNew(item) = True Then
                                                    'Add item translation for item key translation later
                                                    choiceItemTranslator.Add(oldItemID, item.ID)
                                                End If
                                                oldItemID = Nothing
                                            End If
                                            item = Nothing
                                        Next
                                    End If
                                End If
                            End If
                            'Cleanup after each pass
                            oldID = Nothing
                            reassignItemKey = Nothing
                        End If
                        pc = Nothing
                    Next
                    choices = Nothing
                End If
                oProduct = Nothing
                ' Exiting here leaves the reader on the Product end tag, which ParseProducts then
                ' passes over while looking for the next Product.
                Exit While
            End If
            ' Every nested section is consumed by its own parser before this Select sees further
            ' elements. This keeps child elements such as a choice's or a discount's ID from
            ' landing in oProduct.ID.
            If x.NodeType = XmlNodeType.Element Then
                Select Case x.Name
                    Case "ID"
                        ' The document's product ID is set on the new Product before creation. The
                        ' last pass later refers to products by these same document IDs.
                        If x.IsEmptyElement = False Then oProduct.ID = x.ReadString
                    Case "ProductName"
                        If x.IsEmptyElement = False Then oProduct.ProductName = x.ReadString
                    Case "ProductTypeID"
                        If x.IsEmptyElement = False Then oProduct.ProductTypeID = CInt(x.ReadString)
                    Case "ListPrice"
                        If x.IsEmptyElement = False Then oProduct.ListPrice = CDec(x.ReadString)
                    Case "SitePrice"
                        If x.IsEmptyElement = False Then oProduct.SitePrice = CDec(x.ReadString)
                    Case "SiteCost"
                        If x.IsEmptyElement = False Then oProduct.SiteCost = CDec(x.ReadString)
                    Case "MetaKeywords"
                        If x.IsEmptyElement = False Then oProduct.MetaKeywords = x.ReadString
                    Case "MetaDescription"
                        If x.IsEmptyElement = False Then oProduct.MetaDescription = x.ReadString
                    Case "MetaTitle"
                        If x.IsEmptyElement = False Then oProduct.MetaTitle = x.ReadString
                    Case "TaxExempt"
                        ' WriteSingleProduct wrote these flags as integers, and CBool maps any
                        ' nonzero number to True.
                        If x.IsEmptyElement = False Then oProduct.TaxExempt = CBool(x.ReadString)
                    Case "TaxClass"
                        If x.IsEmptyElement = False Then oProduct.TaxClass = CInt(x.ReadString)
                    Case "NonShipping"
                        If x.IsEmptyElement = False Then oProduct.NonShipping = CBool(x.ReadString)
                    Case "ShipSeparately"
                        If x.IsEmptyElement = False Then oProduct.ShipSeparately = CBool(x.ReadString)
                    Case "DropShipMode"
                        If x.IsEmptyElement = False Then oProduct.DropShipMode = CType(CInt(x.ReadString), Catalog.ProductDropShipMode)
                    Case "ShippingWeight"
                        If x.IsEmptyElement = False Then oProduct.ShippingWeight = CDbl(x.ReadString)
                    Case "ShippingLength"
                        If x.IsEmptyElement = False Then oProduct.ShippingLength = CDbl(x.ReadString)
                    Case "ShippingWidth"
                        If x.IsEmptyElement = False Then oProduct.ShippingWidth = CDbl(x.ReadString)
                    Case "ShippingHeight"
                        If x.IsEmptyElement = False Then oProduct.ShippingHeight = CDbl(x.ReadString)
                    Case "Status"
                        If x.IsEmptyElement = False Then oProduct.Status = CType(CInt(x.ReadString), Catalog.ProductStatus)
                    Case "ImageFileSmall"
                        If x.IsEmptyElement = False Then oProduct.ImageFileSmall = x.ReadString
                    Case "ImageFileMedium"
                        If x.IsEmptyElement = False Then oProduct.ImageFileMedium = x.ReadString
                    Case "CreationDate"
                        ' CDate parses with the current culture, so it must meet the same date
                        ' text format the export produced.
                        If x.IsEmptyElement = False Then oProduct.CreationDate = CDate(x.ReadString)
                    Case "MinimumQty"
                        If x.IsEmptyElement = False Then oProduct.MinimumQty = CInt(x.ReadString)
                    Case "ParentID"
                        If x.IsEmptyElement = False Then oProduct.ParentID = CInt(x.ReadString)
                    Case "VariantDisplayMode"
                        If x.IsEmptyElement = False Then oProduct.VariantDisplay = CType(CInt(x.ReadString), Catalog.VariantDisplayMode)
                    Case "InventoryAvailableQty"
                        If x.IsEmptyElement = False Then oProduct.InventoryAvailableQty = CInt(x.ReadString)
                    Case "InventoryLowStockNotice"
                        If x.IsEmptyElement = False Then oProduct.InventoryLowStockNotice = CInt(x.ReadString)
                    Case "InventoryStatus"
                        If x.IsEmptyElement = False Then oProduct.InventoryStatus = CType(CInt(x.ReadString), Catalog.ProductInventoryStatus)
                    Case "InventoryNotAvailableStatus"
                        If x.IsEmptyElement = False Then oProduct.InventoryNotAvailableStatus = CType(CInt(x.ReadString), Catalog.ProductInventoryStatus)
                    Case "InventoryNotAvailableMessage"
                        If x.IsEmptyElement = False Then oProduct.InventoryNotAvailableMessage = x.ReadString
                    Case "ShortDescription"
                        If x.IsEmptyElement = False Then oProduct.ShortDescription = x.ReadString
                    Case "LongDescription"
                        If x.IsEmptyElement = False Then oProduct.LongDescription = x.ReadString
                    Case "ManufacturerID"
                        If x.IsEmptyElement = False Then oProduct.ManufacturerID = CInt(x.ReadString)
                    Case "VendorID"
                        If x.IsEmptyElement = False Then oProduct.VendorID = CInt(x.ReadString)
                    Case "GiftWrapAllowed"
                        If x.IsEmptyElement = False Then oProduct.GiftWrapAllowed = CBool(x.ReadString)
                    Case "ProductPropertyValues"
                        If x.IsEmptyElement = False Then
                            ParseProductPropertyValues(x, propertyValues)
                        End If
                    Case "ProductImages"
                        If x.IsEmptyElement = False Then
                            ParseProductImages(x, productImages)
                        End If
                    Case "CategoryLinks"
                        If x.IsEmptyElement = False Then
                            ParseProductCategoryLinks(x, categories)
                        End If
                    Case "ProductReviews"
                        If x.IsEmptyElement = False Then
                            ParseProductReviews(x, productReviews)
                        End If
                    Case "ProductVolumeDiscounts"
                        If x.IsEmptyElement = False Then
                            ParseProductVolumeDiscounts(x, productVolumeDiscounts)
                        End If
                    Case "ProductFiles"
                        If x.IsEmptyElement = False Then
                            ParseProductFiles(x, productFiles)
                        End If
                    Case "ProductChoices"
                        If x.IsEmptyElement = False Then
                            ParseProductChoices(x, choices)
                        End If
                    Case "ProductInventoryKeys"
                        ' Pass 1 only reads past the keys. The item IDs inside them can be
                        ' translated only after every product's choices exist.
                        If x.IsEmptyElement = False Then
                            ' these keys will be processed on pass 2 of the import
                            While x.Read
                                If x.NodeType = XmlNodeType.EndElement AndAlso x.Name = "ProductInventoryKeys" Then
                                    Exit While
                                End If
                            End While
                        End If
                    ' Related items are read past here and linked later, once the product named by
                    ' ID2 has also been created.
                    Case "RelatedItems"
                        ' related items are processed in pass 2
                        While x.Read
                            If x.NodeType = XmlNodeType.EndElement AndAlso x.Name = "RelatedItems" Then
                                Exit While
                            End If
                        End While

                    Case Else
                End Select
            End If
        End While
    End Sub

    Private Shared Sub ParseProductPropertyValues(ByRef x As XmlTextReader, ByRef props As ArrayList)
        While x.Read = True
            If x.NodeType = XmlNodeType.EndElement And x.Name = "ProductPropertyValues" Then
                Exit While
            End If
            If x.NodeType = XmlNodeType.Element And x.Name = "ProductPropertyValue" Then
                ParseSingleProductPropertyValue(x, props)
            End If
        End While
    End Sub

    ''' <summary>
    ''' Each ProductPropertyValue becomes one object, appended at its end tag. PropertyID must be
    ''' numeric because CInt runs without an empty-element check.
    ''' </summary>
    Private Shared Sub ParseSingleProductPropertyValue(ByRef x As XmlTextReader, ByRef props As ArrayList)
        Dim prop As New Catalog.ProductPropertyValue
        While x.Read = True
            If x.NodeType = XmlNodeType.EndElement And x.Name = "ProductPropertyValue" Then
                props.Add(prop)
                Exit While
            End If
            If x.NodeType = XmlNodeType.Element Then
                Select Case x.Name
                    Case "ProductID"
                        prop.ProductID = x.ReadString
                    Case "PropertyID"
                        prop.PropertyID = CInt(x.ReadString)
                    Case "PropertyValue"
                        prop.PropertyValue = x.ReadString
                End Select
            End If
        End While
    End Sub

    Private Shared Sub ParseProductImages(ByRef x As XmlTextReader, ByRef images As ArrayList)
        While x.Read = True
            If x.NodeType = XmlNodeType.EndElement And x.Name = "ProductImages" Then
                Exit While
            End If
            If x.NodeType = XmlNodeType.Element And x.Name = "ProductImage" Then
                ParseSingleProductImage(x, images)
            End If
        End While
    End Sub

    ''' <summary>
    ''' ImageID is ignored, and ProductID is read but later replaced by the new product ID in
    ''' ParseSingleProduct.
    ''' </summary>
    Private Shared Sub ParseSingleProductImage(ByRef x As XmlTextReader, ByRef images As ArrayList)
        Dim oImage As New Catalog.ProductImage
        While x.Read = True
            If x.NodeType = XmlNodeType.EndElement And x.Name = "ProductImage" Then
                images.Add(oImage)
                Exit While
            End If
            If x.NodeType = XmlNodeType.Element Then
                Select Case x.Name
                    Case "ProductID"
                        oImage.ProductID = x.ReadString
                    Case "FileName"
                        oImage.FileName = x.ReadString
                    Case "Caption"
                        oImage.Caption = x.ReadString

                    Case Else
                End Select
            End If
        End While
    End Sub

    Private Shared Sub ParseProductCategoryLinks(ByRef x As XmlTextReader, ByRef cats As ArrayList)
        While x.Read = True
            If x.NodeType = XmlNodeType.EndElement And x.Name = "CategoryLinks" Then
                Exit While
            End If
            If x.NodeType = XmlNodeType.Element And x.Name = "CategoryLink" Then
                ParseSingleProductCategoryLink(x, cats)
            End If
        End While
    End Sub

    ''' <summary>
    ''' Only CategoryID matters. An ID of 0 or less, including a missing CategoryID element, adds no
    ''' link.
    ''' </summary>
    Private Shared Sub ParseSingleProductCategoryLink(ByRef x As XmlTextReader, ByRef cats As ArrayList)
        Dim id As Integer = 0
        While x.Read = True
            If x.NodeType = XmlNodeType.EndElement And x.Name = "CategoryLink" Then
                If id > 0 Then cats.Add(id)
                Exit While
            End If
            If x.NodeType = XmlNodeType.Element Then
                Select Case x.Name
                    Case "CategoryID"
                        id = CInt(x.ReadString)

                    Case Else
                End Select
            End If
        End While
    End Sub

    Private Shared Sub ParseProductReviews(ByRef x As XmlTextReader, ByRef reviews As ArrayList)
        While x.Read = True
            If x.NodeType = XmlNodeType.EndElement And x.Name = "ProductReviews" Then
                Exit While
            End If
            If x.NodeType = XmlNodeType.Element And x.Name = "ProductReview" Then
                ParseSingleProductReview(x, reviews)
            End If
        End While
    End Sub

    ''' <summary>
    ''' The review's own ID is not read. The object is appended at the ProductReview end tag and the
    ''' local reference is cleared.
    ''' </summary>
    Private Shared Sub ParseSingleProductReview(ByRef x As XmlTextReader, ByRef reviews As ArrayList)
        Dim pr As New Catalog.ProductReview
        While x.Read = True
            If x.NodeType = XmlNodeType.EndElement And x.Name = "ProductReview" Then
                reviews.Add(pr)
                pr = Nothing
                Exit While
            End If
            If x.NodeType = XmlNodeType.Element Then
                Select Case x.Name
                    Case "UserID"
                        If x.IsEmptyElement = False Then pr.UserID = CInt(x.ReadString)
                    Case "ProductID"
                        If x.IsEmptyElement = False Then pr.ProductID = x.ReadString
                    Case "ReviewDate"
                        If x.IsEmptyElement = False Then pr.ReviewDate = CDate(x.ReadString)
                    Case "Rating"
                        If x.IsEmptyElement = False Then pr.Rating = CInt(x.ReadString)
                    Case "Karma"
                        If x.IsEmptyElement = False Then pr.Karma = CInt(x.ReadString)
                    Case "Description"
                        If x.IsEmptyElement = False Then pr.Description = x.ReadString
                    Case "Approved"
                        If x.IsEmptyElement = False Then pr.Approved = CBool(x.ReadString)
                    Case Else
                End Select
            End If
        End While
    End Sub

    Private Shared Sub ParseProductVolumeDiscounts(ByRef x As XmlTextReader, ByRef discounts As ArrayList)
        While x.Read = True
            If x.NodeType = XmlNodeType.EndElement And x.Name = "ProductVolumeDiscounts" Then
                Exit While
            End If
            If x.NodeType = XmlNodeType.Element And x.Name = "ProductVolumeDiscount" Then
                ParseSingleProductVolumeDiscount(x, discounts)
            End If
        End While
    End Sub

    Private Shared Sub ParseSingleProductVolumeDiscount(ByRef x As XmlTextReader, ByRef discounts As ArrayList)
        Dim v As New Catalog.ProductVolumeDiscount
        While x.Read = True
            If x.NodeType = XmlNodeType.EndElement And x.Name = "ProductVolumeDiscount" Then
                discounts.Add(v)
                Exit While
            End If
            If x.NodeType = XmlNodeType.Element Then
                Select Case x.Name
                    Case "ID"
                        If x.IsEmptyElement = False Then v.ID = CInt(x.ReadString)
                    Case "ProductID"
                        If x.IsEmptyElement = False Then v.ProductID = x.ReadString
                    Case "Qty"
                        If x.IsEmptyElement = False Then v.Qty = CInt(x.ReadString)
                    Case "Price"
                        If x.IsEmptyElement = False Then v.Price = CDec(x.ReadString)
                    Case Else
                End Select
            End If
        End While
    End Sub

    Private Shared Sub ParseProductFiles(ByRef x As XmlTextReader, ByRef files As ArrayList)
        While x.Read = True
            If x.NodeType = XmlNodeType.EndElement And x.Name = "ProductFiles" Then
                Exit While
            End If
            If x.NodeType = XmlNodeType.Element And x.Name = "ProductFile" Then
                ParseSingleProductFile(x, files)
            End If
        End While
    End Sub

    ''' <summary>
    ''' FileID and ProductID are parsed, but only the remaining fields reach AddNewFileDownload.
    ''' </summary>
    Private Shared Sub ParseSingleProductFile(ByRef x As XmlTextReader, ByRef files As ArrayList)
        Dim obj As New Catalog.ProductFile
        While x.Read = True
            If x.NodeType = XmlNodeType.EndElement And x.Name = "ProductFile" Then
                files.Add(obj)
                obj = Nothing
                Exit While
            End If
            If x.NodeType = XmlNodeType.Element Then
                Select Case x.Name
                    Case "FileID"
                        If x.IsEmptyElement = False Then obj.FileID = x.ReadString
                    Case "ProductID"
                        If x.IsEmptyElement = False Then obj.ProductID = x.ReadString
                    Case "AvailableMinutes"
                        If x.IsEmptyElement = False Then obj.AvailableMinutes = CInt(x.ReadString)
                    Case "MaxDownloads"
                        If x.IsEmptyElement = False Then obj.MaxDownloads = CInt(x.ReadString)
                    Case "FileName"
                        If x.IsEmptyElement = False Then obj.FileName = x.ReadString
                    Case "Title"
                        If x.IsEmptyElement = False Then obj.Title = x.ReadString
                    Case Else
                End Select
            End If
        End While
    End Sub

    'Parse Product Choices
    Private Shared Sub ParseProductChoices(ByRef x As XmlTextReader, ByRef choices As ArrayList)
        While x.Read = True
            If x.NodeType = XmlNodeType.EndElement And x.Name = "ProductChoices" Then
                Exit While
            End If
            If x.NodeType = XmlNodeType.Element And x.Name = "ProductChoice" Then
                ParseSingleProductChoice(x, choices)
            End If
        End While
    End Sub

    'Parse a Single Product Choice
    Private Shared Sub ParseSingleProductChoice(ByRef x As XmlTextReader, ByRef choices As ArrayList)
        ' Items are gathered in an ArrayList and copied into choice.Items at the end tag. ReDim to
        ' Count - 1 gives a zero-length array when there are no items: Count 0 becomes ReDim
        ' Items(-1).
        Dim choice As New Catalog.ProductChoice
        Dim myChoiceItems As New ArrayList
        While x.Read = True
            If x.NodeType = XmlNodeType.EndElement And x.Name = "ProductChoice" Then
                Dim i As Integer
                ReDim choice.Items(myChoiceItems.Count - 1)
                For i = 0 To myChoiceItems.Count - 1
                    choice.Items(i) = CType(myChoiceItems(i), Catalog.ProductChoiceItem)
                Next i
                choices.Add(choice)
                myChoiceItems = Nothing
                choice = Nothing
                Exit While
            End If
            If x.NodeType = XmlNodeType.Element Then
                Select Case x.Name
                    Case "ID"
                        If x.IsEmptyElement = False Then choice.ID = CInt(x.ReadString)
                    Case "PropertyName"
                        If x.IsEmptyElement = False Then choice.PropertyName = x.ReadString
                    Case "DisplayName"
                        If x.IsEmptyElement = False Then choice.DisplayName = x.ReadString
                    Case "TypeCode"
                        If x.IsEmptyElement = False Then choice.TypeCode = CType(CInt(x.ReadString), Catalog.ProductChoiceType)
                    Case "Shared"
                        ' Shared was written as 1 or 0: CBool("1") is True and CBool("0") is
                        ' False.
                        If x.IsEmptyElement = False Then choice.IsShared = CBool(x.ReadString)
                    Case "TextRows"
                        If x.IsEmptyElement = False Then choice.TextRows = CInt(x.ReadString)
                    Case "TextColumns"
                        If x.IsEmptyElement = False Then choice.TextColumns = CInt(x.ReadString)
                    Case "TextWrap"
                        If x.IsEmptyElement = False Then choice.TextWrap = CBool(x.ReadString)
                    Case "Html"
                        If x.IsEmptyElement = False Then choice.Html = x.ReadString
                    Case "ProductChoiceItems"
                        ' ParseProductChoiceItems reads to the ProductChoiceItems end tag, so an
                        ' item's ID or ImageURL never overwrites the choice's own fields.
                        ParseProductChoiceItems(x, myChoiceItems)
                End Select
            End If
        End While
    End Sub

    'Parse Product Choice Items
    Private Shared Sub ParseProductChoiceItems(ByRef x As XmlTextReader, ByRef choiceItems As ArrayList)
        While x.Read = True
            If x.NodeType = XmlNodeType.EndElement And x.Name = "ProductChoiceItems" Then
                Exit While
            End If
            If x.NodeType = XmlNodeType.Element And x.Name = "ProductChoiceItem" Then
                ParseSingleProductChoiceItem(x, choiceItems)
            End If
        End While
    End Sub

    'Parse single Product Choice Item
    Private Shared Sub ParseSingleProductChoiceItem(ByRef x As XmlTextReader, ByRef choiceItems As ArrayList)
        ' Each item keeps its source ID, which ParseSingleProduct records before CreateNew
        ' replaces it. ChoiceID is overwritten there with the new choice's ID.
        Dim choiceItem As New Catalog.ProductChoiceItem
        While x.Read = True
            If x.NodeType = XmlNodeType.EndElement And x.Name = "ProductChoiceItem" Then
                choiceItems.Add(choiceItem)
                choiceItem = Nothing
                Exit While
            End If
            If x.NodeType = XmlNodeType.Element Then
                Select Case x.Name
                    Case "ID"
                        If x.IsEmptyElement = False Then choiceItem.ID = CInt(x.ReadString)
                    Case "ChoiceID"
                        If x.IsEmptyElement = False Then choiceItem.ChoiceID = CInt(x.ReadString)
                    Case "DisplayText"
                        If x.IsEmptyElement = False Then choiceItem.DisplayText = x.ReadString
                    Case "DisplayValue"
                        If x.IsEmptyElement = False Then choiceItem.DisplayValue = x.ReadString
                    Case "SortOrder"
                        If x.IsEmptyElement = False Then choiceItem.SortOrder = CInt(x.ReadString)
                    Case "Selected"
                        If x.IsEmptyElement = False Then choiceItem.Selected = CBool(x.ReadString)
                    Case "ImageURL"
                        If x.IsEmptyElement = False Then choiceItem.ImageURL = x.ReadString
                    Case "PriceAdjustment"
                        If x.IsEmptyElement = False Then choiceItem.PriceAdjustment = CDec(x.ReadString)
                    Case "CostAdjustment"
                        If x.IsEmptyElement = False Then choiceItem.CostAdjustment = CDec(x.ReadString)
                End Select
            End If
        End While
    End Sub

    '*************************** Products wrap-up
    '
    ' This pass handles:
    '   * Product Inventory key
    '   *   : translate inventory keys to new Choice Item IDs
    '
    ' * Related Item list
    '
    Private Shared Sub ParseProductsPass2(ByRef x As XmlTextReader, ByRef choiceItemTranslator As Hashtable)
        While x.Read
            If x.NodeType = XmlNodeType.EndElement And x.Name = "Products" Then
                Exit While
            End If
            If x.NodeType = XmlNodeType.Element And x.Name = "Product" Then
                ParseSingleProductPass2(x, choiceItemTranslator)
            End If
        End While
    End Sub

    ''' <summary>
    ''' Reads only the inventory keys and related items of each product and writes them at the
    ''' Product end tag. The product ID comes from those child elements, not from the product's own
    ''' ID element, so a product with neither section does nothing.
    ''' </summary>
    Private Shared Sub ParseSingleProductPass2(ByRef x As XmlTextReader, ByRef choiceItemTranslator As Hashtable)
        Dim productID As String = ""
        ' Both lists are filled while reading and applied together at the end tag, once productID
        ' is known.
        Dim relatedItems As New ArrayList
        Dim inventoryKeys As New ArrayList

        While x.Read
            If x.NodeType = XmlNodeType.EndElement And x.Name = "Product" Then

                ' process related items
                For i As Integer = 0 To relatedItems.Count - 1
                    ' Related links use the document's product IDs on both sides, without
                    ' translation.
                    CatalogServices.Products.AddRelatedItemToProduct(productID, CStr(relatedItems(i)))
                Next
                relatedItems = Nothing

                ' process inventory keys.
                For i As Integer = 0 To inventoryKeys.Count - 1
                    Dim key As Catalog.ProductInventoryKey = CType(inventoryKeys(i), Catalog.ProductInventoryKey)
                    If (key Is Nothing) = False Then
                        key.ProductID = productID
                        ' The key's item IDs are remapped to those created in pass 3 and the key
                        ' is regenerated. A key that comes back empty is not stored.
                        key.InventoryKey = TranslateInventoryKey(key.InventoryKey, choiceItemTranslator)
                        If key.InventoryKey.Length > 0 Then
                            CatalogServices.ProductInventory.CreateNew(key)
                        End If
                    End If
                    key = Nothing
                Next
                inventoryKeys = Nothing
                Exit While
            End If
            If x.NodeType = XmlNodeType.Element Then
                Select Case x.Name
                    Case "ProductInventoryKeys"
                        If x.IsEmptyElement = False Then
                            ' productID is passed ByRef, so the first nested ProductID or ID1
                            ' value becomes this product's ID for both lists.
                            ParseProductInventoryKeys(x, inventoryKeys, productID)
                        End If
                    Case "RelatedItems"
                        If x.IsEmptyElement = False Then
                            ParseRelatedItems(x, relatedItems, productID)
                        End If

                    Case Else
                End Select
            End If
        End While
    End Sub

    '
    ' InventoryKey for a shared choice is an ID value of the choice item from the original 
    ' catalog. It must be translated to the new choice item ID value in this catalog.
    Private Shared Sub ParseProductInventoryKeys(ByRef x As XmlTextReader, ByRef inventoryKeys As ArrayList, ByRef productID As String)
        While x.Read = True
            If x.NodeType = XmlNodeType.EndElement And x.Name = "ProductInventoryKeys" Then
                Exit While
            End If
            If x.NodeType = XmlNodeType.Element And x.Name = "ProductInventoryKey" Then
                ParseSingleProductInventoryKey(x, inventoryKeys, productID)
            End If
        End While
    End Sub

    ''' <summary>
    ''' Each key's own ProductID is read, and the first one also sets the shared productID.
    ''' ParseSingleProductPass2 overwrites every key's ProductID with that shared value before
    ''' saving.
    ''' </summary>
    Private Shared Sub ParseSingleProductInventoryKey(ByRef x As XmlTextReader, ByRef inventoryKeys As ArrayList, ByRef productID As String)
        Dim pik As New Catalog.ProductInventoryKey
        While x.Read = True
            If x.NodeType = XmlNodeType.EndElement And x.Name = "ProductInventoryKey" Then
                inventoryKeys.Add(pik)
                pik = Nothing
                Exit While
            End If
            If x.NodeType = XmlNodeType.Element Then
                Select Case x.Name
                    Case "ProductID"
                        If x.IsEmptyElement = False Then
                            If productID.Length < 1 Then
                                productID = x.ReadString
                                pik.ProductID = productID
                            Else
                                pik.ProductID = x.ReadString
                            End If
                        End If
                    Case "InventoryKey"
                        If x.IsEmptyElement = False Then pik.InventoryKey = x.ReadString
                    Case "Qty"
                        If x.IsEmptyElement = False Then pik.Qty = CInt(x.ReadString)
                    Case Else
                End Select
            End If
        End While
    End Sub

    ''' <summary>
    ''' Rewrites each hyphen-separated item ID through the translator and keeps untranslated
    ''' ones as they are, then rebuilds the key in ascending order as the store builds it.
    ''' Example: "12-40" with 12→305 gives "40-305". Every segment must parse as an Integer or
    ''' Integer.Parse throws, and the result keeps the same number of segments.
    ''' </summary>
    Private Shared Function TranslateInventoryKey(ByVal originalKey As String, ByRef choiceItemTranslator As Hashtable) As String
        Dim results As String = ""
        Dim arr As String() = originalKey.Split("-"c)
        If (arr Is Nothing) = False Then
            For i As Integer = 0 To arr.Length - 1
                'Note that the inventory key can contain Shared and AddOn choice items IDs
                If choiceItemTranslator.Contains(Integer.Parse(arr(i))) Then
                    arr(i) = CStr(choiceItemTranslator.Item(Integer.Parse(arr(i))))
                End If
            Next
            results = CatalogServices.ProductChoices.GenerateInventoryKeyForItemIDs(Array.ConvertAll(arr, AddressOf Integer.Parse))
        End If
        Return results
    End Function

    ''' <summary>
    ''' Stops at the RelatedItems end tag. productID is ByRef, so ParseSingleRelatedItem can set it
    ''' for the whole product.
    ''' </summary>
    Private Shared Sub ParseRelatedItems(ByRef x As XmlTextReader, ByRef relatedItems As ArrayList, ByRef productID As String)
        While x.Read = True
            If x.NodeType = XmlNodeType.EndElement And x.Name = "RelatedItems" Then
                Exit While
            End If
            If x.NodeType = XmlNodeType.Element And x.Name = "RelatedItem" Then
                ParseSingleRelatedItem(x, relatedItems, productID)
            End If
        End While
    End Sub

    ''' <summary>
    ''' ID1 fills the shared productID only if no earlier element set it. ID2 is the related
    ''' product's ID and is appended at the RelatedItem end tag, even when it is empty.
    ''' </summary>
    Private Shared Sub ParseSingleRelatedItem(ByRef x As XmlTextReader, ByRef relatedItems As ArrayList, ByRef productID As String)
        Dim relatedID As String = ""
        While x.Read = True
            If x.NodeType = XmlNodeType.EndElement And x.Name = "RelatedItem" Then
                relatedItems.Add(relatedID)
                Exit While
            End If
            If x.NodeType = XmlNodeType.Element Then
                Select Case x.Name
                    Case "ID1"
                        If x.IsEmptyElement = False Then
                            If productID.Length < 1 Then
                                productID = x.ReadString
                            End If
                        End If
                    Case "ID2"
                        If x.IsEmptyElement = False Then relatedID = x.ReadString
                    Case Else
                End Select
            End If
        End While
    End Sub

    '*************************** Users

    Private Shared Sub ParseUsers(ByRef x As XmlTextReader)
        While x.Read
            If x.NodeType = XmlNodeType.EndElement And x.Name = "Users" Then
                Exit While
            End If
            If x.NodeType = XmlNodeType.Element And x.Name = "User" Then
                ParseSingleUser(x)
            End If
        End While
    End Sub

    ''' <summary>
    ''' Builds a UserAccount from the element. At the User end tag it creates the account from user
    ''' name and password, then updates it with all parsed fields under the new ID.
    ''' </summary>
    Private Shared Sub ParseSingleUser(ByRef x As XmlTextReader)
        Dim oUser As New Membership.UserAccount
        While x.Read
            If x.NodeType = XmlNodeType.EndElement And x.Name = "User" Then
                'First create the user, then update the user object
                Try
                    ' Any exception from creation or update is logged and not rethrown, so one
                    ' failing user does not stop the rest of the import.
                    Dim createUser As Membership.UserAccount = MembershipServices.CreateUser(oUser.UserName, oUser.Password)
                    ' Only a non-Nothing result with a positive ID counts as created; otherwise
                    ' the parsed fields are discarded.
                    If (createUser Is Nothing) = False AndAlso createUser.ID > 0 Then
                        ' Copying the new ID onto the parsed object lets UpdateUser target the
                        ' created account with the parsed Email, names, Salt, PricingLevel and
                        ' addresses.
                        oUser.ID = createUser.ID
                        MembershipServices.UpdateUser(oUser)
                    End If
                Catch ex As Exception
                    EventLog.LogEvent(ex)
                End Try
                Exit While
            End If
            If x.NodeType = XmlNodeType.Element Then
                Dim s As String
                Select Case x.Name
                    Case "Comment"
                        If x.IsEmptyElement = False Then oUser.Comment = x.ReadString
                    Case "Email"
                        If x.IsEmptyElement = False Then oUser.Email = x.ReadString
                    Case "FirstName"
                        If x.IsEmptyElement = False Then oUser.FirstName = x.ReadString
                    Case "LastName"
                        If x.IsEmptyElement = False Then oUser.LastName = x.ReadString
                    Case "Password"
                        If x.IsEmptyElement = False Then oUser.Password = x.ReadString
                    Case "PasswordHint"
                        If x.IsEmptyElement = False Then oUser.PasswordHint = x.ReadString
                    Case "PricingLevel"
                        If x.IsEmptyElement = False Then oUser.PricingLevel = CInt(x.ReadString)
                    Case "Salt"
                        If x.IsEmptyElement = False Then oUser.Salt = x.ReadString
                    Case "TaxExempt"
                        If x.IsEmptyElement = False Then
                            s = x.ReadString
                            ' Only the exact text "True" sets TaxExempt; "true", "1" or anything
                            ' else gives False. WriteSingleUser's Boolean output is "True" or
                            ' "False", so the value round-trips.
                            If s = "True" Then
                                oUser.TaxExempt = True
                            Else
                                oUser.TaxExempt = False
                            End If
                        End If
                    Case "UserName"
                        If x.IsEmptyElement = False Then oUser.UserName = x.ReadString
                    Case "AddressBook"
                        If x.IsEmptyElement = False Then
                            ' The address parser replaces oUser.Addresses with a new collection
                            ' and fills it before the user is created.
                            ParseUserAddressBook(x, oUser)
                        End If
                    Case Else
                End Select
            End If
        End While
        oUser = Nothing
    End Sub
    '----------------------------------------------------------------------
    ' Parameters:
    '   x   [out] XmlTextReader. This is an ByRef argument, and will be
    '       advanced along with the caller XmlTextReader.
    '   u   [in/out] User Account object to receive the input data.
    '----------------------------------------------------------------------
    Private Shared Sub ParseUserAddressBook(ByRef x As XmlTextReader, ByRef u As Membership.UserAccount)
        ' A new collection replaces whatever the account held, so the addresses are exactly those
        ' in this AddressBook element.
        u.Addresses = New Contacts.AddressCollection
        While x.Read
            If x.NodeType = XmlNodeType.EndElement And x.Name = "AddressBook" Then
                Exit While
            End If
            If x.NodeType = XmlNodeType.Element And x.Name = "Address" Then
                ParseSingleUserAddress(x, u)
            End If
        End While
        '-----------------------------------------------------------------------------------
        ' Don't clear u.Addresses here, the caller may need to have the list returned.
        '-----------------------------------------------------------------------------------
    End Sub
    '----------------------------------------------------------------------
    ' Parameters:
    '   x   [out] XmlTextReader. This is an ByRef argument, and will be
    '       advanced along with the caller XmlTextReader.
    '   u   [in/out] User Account with address information.
    '----------------------------------------------------------------------
    Private Shared Sub ParseSingleUserAddress(ByRef x As XmlTextReader, ByRef u As Membership.UserAccount)
        Dim oAddress As New Contacts.Address
        While x.Read
            If x.NodeType = XmlNodeType.EndElement And x.Name = "Address" Then
                ' Each address is added at its end tag, with the ID taken from the document.
                u.Addresses.Add(oAddress)
                Exit While
            End If
            If x.NodeType = XmlNodeType.Element Then
                Select Case x.Name
                    Case "ID"
                        If x.IsEmptyElement = False Then
                            oAddress.ID = CInt(x.ReadString)
                        End If
                    Case "FirstName"
                        If x.IsEmptyElement = False Then oAddress.FirstName = x.ReadString
                    Case "LastName"
                        If x.IsEmptyElement = False Then oAddress.LastName = x.ReadString
                    Case "MiddleInitial"
                        If x.IsEmptyElement = False Then oAddress.MiddleInitial = x.ReadString
                    Case "CompanyName"
                        If x.IsEmptyElement = False Then oAddress.CompanyName = x.ReadString
                    ' Each Case label must match the element name written by the address
                    ' collection exactly; an element that matches no label leaves that field at
                    ' its default.
                    Case "StreeLine1"
                        If x.IsEmptyElement = False Then oAddress.StreetLine1 = x.ReadString
                    Case "StreetLine2"
                        If x.IsEmptyElement = False Then oAddress.StreetLine2 = x.ReadString
                    Case "City"
                        If x.IsEmptyElement = False Then oAddress.City = x.ReadString
                    Case "StateName"
                        If x.IsEmptyElement = False Then oAddress.StateName = x.ReadString
                    Case "StateCode"
                        If x.IsEmptyElement = False Then oAddress.StateCode = x.ReadString
                    Case "PostalCode"
                        If x.IsEmptyElement = False Then oAddress.PostalCode = x.ReadString
                    Case "CountryName"
                        If x.IsEmptyElement = False Then oAddress.CountryName = x.ReadString
                    Case "CountryCode"
                        If x.IsEmptyElement = False Then oAddress.CountryCode = x.ReadString
                    Case "PhoneNumber"
                        If x.IsEmptyElement = False Then oAddress.PhoneNumber = x.ReadString
                    Case "FaxNumber"
                        If x.IsEmptyElement = False Then oAddress.FaxNumber = x.ReadString
                    Case "WebSiteUrl"
                        If x.IsEmptyElement = False Then oAddress.WebSiteURL = x.ReadString

                End Select
            End If
        End While
        oAddress = Nothing

    End Sub

#End Region

    '------------------------------------------------------------------------
    '
    '   Inventory Level Import and Export
    '   This feature allows inventory quantity to be imported and exported
    '------------------------------------------------------------------------
    Public NotInheritable Class InventoryXML

#Region "Ctor"
        Private Sub New()
        End Sub
#End Region

#Region "Export"
        ''' <summary>
        ''' Writes only stock fields and inventory keys for every product, under the same
        ''' IXNOTRO2004 root, in the form ImportInventoryXML reads.
        ''' </summary>
        Public Shared Function ExportInventoryXML() As String
            Dim result As String = ""
            Dim stringWriter As New StringWriter
            Dim xmlWriter As New XmlTextWriter(stringWriter)
            xmlWriter.Formatting = Formatting.Indented
            xmlWriter.Indentation = 5

            ' Uses the same root name as ExportXML. ImportInventoryXML looks only for
            ' ProductInventoryLevels and ignores everything else under the root.
            xmlWriter.WriteStartElement("IXNOTRO2004")

            Dim dt As DataTable
            dt = CatalogServices.Products.ListAllProducts
            ' With no products the root is written empty, and importing that document changes
            ' nothing.
            If (dt Is Nothing) = False AndAlso dt.Rows.Count > 0 Then
                xmlWriter.WriteStartElement("ProductInventoryLevels")
                For i As Integer = 0 To dt.Rows.Count - 1
                    WriteSingleProductInventoryLevel(xmlWriter, dt.Rows(i))
                Next
                xmlWriter.WriteEndElement()
            End If
            xmlWriter.WriteEndElement()
            xmlWriter.Flush()
            xmlWriter.Close()
            result = stringWriter.GetStringBuilder.ToString

            Return result
        End Function

        Private Shared Sub WriteSingleProductInventoryLevel(ByRef x As XmlTextWriter, ByVal dr As DataRow)
            '
            ' This import/export is only concerned with 
            '  These fields:
            '   ProductID
            '   InventoryAvailableQty
            '   InventoryLowStockNotice
            '   InventoryStatus
            '   InventoryNotAvailableStatus
            '   InventoryNotAvailableMessage
            '   ProductInventoryKeys
            '       ProductID           - unique to each product
            '       InventoryKey        - duplicate keys allowed within a product
            '       Qty                 - duplicate keys update Qty for that key
            '
            x.WriteStartElement("ProductInventoryLevel")
            ' The product's ID column is written as ProductID, the name
            ' ParseSingleProductInventoryLevel uses to look the product up.
            x.WriteElementString("ProductID", dr("ID"))
            x.WriteElementString("InventoryAvailableQty", XmlConvert.ToInt32(dr("InventoryAvailableQty")))
            x.WriteElementString("InventoryLowStockNotice", XmlConvert.ToInt32(dr("InventoryLowStockNotice")))
            x.WriteElementString("InventoryStatus", XmlConvert.ToInt32(dr("InventoryStatus")))
            x.WriteElementString("InventoryNotAvailableStatus", XmlConvert.ToInt32(dr("InventoryNotAvailableStatus")))
            x.WriteElementString("InventoryNotAvailableMessage", dr("InventoryNotAvailableMessage"))
            ' Calls the outer class's private writer, which a nested class may use, so keys have
            ' the same format as in the full export.
            WriteProductInventoryKeys(x, dr("ID"))
            x.WriteEndElement()
        End Sub
#End Region

#Region "Import"
        '------------------------------------------------------------------------
        ' Description:
        '   Import product inventory levels. This function assumes that 
        '   the XML document is of the standard IXNOTRO2004 type.
        ' Parameters:
        '   xml     [in]    XML document
        ' Return Value:
        '   True    if operation succeeded without fatal errors
        '------------------------------------------------------------------------
        Public Shared Function ImportInventoryXML(ByVal xml As String) As Boolean
            ' Reads the document once and updates existing products and inventory keys in place.
            ' No records are created and no IDs are translated, so the IDs and keys in the
            ' document must match this catalog's.
            Dim result As Boolean = False
            Dim xr As New IO.StringReader(xml)
            Dim xmlReader As New XmlTextReader(xr)
            ' A Nothing resolver stops the reader from fetching external resources named in the
            ' document.
            xmlReader.XmlResolver = Nothing
            While xmlReader.Read
                If xmlReader.NodeType = XmlNodeType.Element Then
                    Select Case xmlReader.Name
                        Case "ProductInventoryLevels"
                            ' This level will read to the EndElement for this level.
                            ' The child elements of "ProductInventoryLevels" exit
                            ' at their own EndElements, returning control to this 
                            ' level.
                            ParseProductInventoryLevels(xmlReader)
                        Case Else
                    End Select
                End If
            End While

            ' True is returned whenever reading completes; products whose lookup fails are skipped
            ' without changing the result.
            result = True
            Return result
        End Function

        Private Shared Sub ParseProductInventoryLevels(ByRef x As XmlTextReader)
            While x.Read
                ' Exiting "ProductInventoryLevels" element, return to Parent level of XML
                If x.NodeType = XmlNodeType.EndElement And x.Name = "ProductInventoryLevels" Then
                    Exit While
                End If
                If x.NodeType = XmlNodeType.Element And x.Name = "ProductInventoryLevel" Then
                    ParseSingleProductInventoryLevel(x)
                End If
            End While
        End Sub

        ''' <summary>
        ''' Fields are staged on a temporary Product, each with its own flag. They are copied onto
        ''' the stored product only when their element was present and non-empty, so omitted fields
        ''' keep their current values.
        ''' </summary>
        Private Shared Sub ParseSingleProductInventoryLevel(ByRef x As XmlTextReader)
            Dim oProduct As New Catalog.Product
            ' Example: a level with only ProductID and InventoryAvailableQty 12 sets stock to 12
            ' and leaves the low-stock notice, both statuses and the message untouched instead of
            ' resetting them to defaults.
            Dim hasInventoryAvailableQty As Boolean = False
            Dim hasInventoryLowStockNotice As Boolean = False
            Dim hasInventoryStatus As Boolean = False
            Dim hasInventoryNotAvailableStatus As Boolean = False
            Dim hasInventoryNotAvailableMessage As Boolean = False
            While x.Read
                If x.NodeType = XmlNodeType.EndElement And x.Name = "ProductInventoryLevel" Then
                    ' Leaving ProductInventoryLevel element, return to Parent level of XML
                    Dim dbProduct As Catalog.Product = CatalogServices.Products.GetProduct(oProduct.ID, True)
                    If (dbProduct Is Nothing) = False Then
                        If hasInventoryAvailableQty = True Then
                            dbProduct.InventoryAvailableQty = oProduct.InventoryAvailableQty
                        End If
                        If hasInventoryLowStockNotice = True Then
                            dbProduct.InventoryLowStockNotice = oProduct.InventoryLowStockNotice
                        End If
                        If hasInventoryStatus = True Then
                            dbProduct.InventoryStatus = oProduct.InventoryStatus
                        End If
                        If hasInventoryNotAvailableMessage = True Then
                            dbProduct.InventoryNotAvailableMessage = oProduct.InventoryNotAvailableMessage
                        End If
                        If hasInventoryNotAvailableStatus = True Then
                            dbProduct.InventoryNotAvailableStatus = oProduct.InventoryNotAvailableStatus
                        End If
                        ' A single Update call writes all the copied fields together.
                        CatalogServices.Products.Update(dbProduct)
                    End If
                    dbProduct = Nothing
                    oProduct = Nothing
                    Exit While
                End If
                If x.NodeType = XmlNodeType.Element Then
                    Select Case x.Name
                        Case "ProductID"        ' Primary Key
                            If x.IsEmptyElement = False Then
                                oProduct.ID = x.ReadString
                            End If
                        Case "InventoryAvailableQty"
                            If x.IsEmptyElement = False Then
                                oProduct.InventoryAvailableQty = CInt(x.ReadString)
                                hasInventoryAvailableQty = True
                            End If
                        Case "InventoryLowStockNotice"
                            If x.IsEmptyElement = False Then
                                oProduct.InventoryLowStockNotice = CInt(x.ReadString)
                                hasInventoryLowStockNotice = True
                            End If
                        Case "InventoryStatus"
                            If x.IsEmptyElement = False Then
                                oProduct.InventoryStatus = CType(CInt(x.ReadString), Catalog.ProductInventoryStatus)
                                hasInventoryStatus = True
                            End If
                        Case "InventoryNotAvailableStatus"
                            If x.IsEmptyElement = False Then
                                oProduct.InventoryNotAvailableStatus = CType(CInt(x.ReadString), Catalog.ProductInventoryStatus)
                                hasInventoryNotAvailableStatus = True
                            End If
                        Case "InventoryNotAvailableMessage"
                            If x.IsEmptyElement = False Then
                                oProduct.InventoryNotAvailableMessage = x.ReadString
                                hasInventoryNotAvailableMessage = True
                            End If
                        Case "ProductInventoryKeys"
                            If x.IsEmptyElement = False Then
                                ' Keys are saved as they are read. They are therefore updated
                                ' before the product's own fields, and even when the product
                                ' lookup later fails.
                                ParseProductInventoryLevelKeys(x)
                            End If
                    End Select
                End If
            End While
        End Sub

        Private Shared Sub ParseProductInventoryLevelKeys(ByRef x As XmlTextReader)
            While x.Read
                ' Exiting "ProductInventoryKeys" element, return to Parent level of XML
                If x.NodeType = XmlNodeType.EndElement And x.Name = "ProductInventoryKeys" Then
                    Exit While
                End If
                If x.NodeType = XmlNodeType.Element And x.Name = "ProductInventoryKey" Then
                    ParseSingleProductInventoryLevelKey(x)
                End If
            End While
        End Sub

        Private Shared Sub ParseSingleProductInventoryLevelKey(ByRef x As XmlTextReader)
            ' Each key is passed to ProductInventory.Update with ProductID, InventoryKey and Qty
            ' exactly as read. The key is not translated, so it must be in the form this catalog
            ' produced.
            Dim oInv As New Catalog.ProductInventoryKey
            While x.Read
                If x.NodeType = XmlNodeType.EndElement And x.Name = "ProductInventoryKey" Then
                    CatalogServices.ProductInventory.Update(oInv)
                    oInv = Nothing
                    Exit While
                End If
                If x.NodeType = XmlNodeType.Element Then
                    Select Case x.Name
                        Case "ProductID"
                            If x.IsEmptyElement = False Then
                                oInv.ProductID = x.ReadString
                            End If
                        Case "InventoryKey"
                            If x.IsEmptyElement = False Then
                                oInv.InventoryKey = x.ReadString
                            End If
                        Case "Qty"
                            If x.IsEmptyElement = False Then
                                oInv.Qty = CInt(x.ReadString)
                            End If
                    End Select
                End If
            End While
        End Sub
#End Region

    End Class
End Class
