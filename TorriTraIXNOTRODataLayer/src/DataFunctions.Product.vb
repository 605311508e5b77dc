' Reads and writes product data, including categories, related items, property values, choices,
' images, inventory, properties and reviews, by calling named stored procedures. Each method
' builds a fresh DataRequest with the procedure name, CommandType.StoredProcedure, named
' parameters and Transactional set to False, then runs it through the shared _Helper or hands the
' procedure name to one of the class's shared select and delete helpers. Most table reads return
' the first result table or an empty one, writes turn the count the helper returns into a Boolean,
' and inserts return the integer read from a NewID column. Dates, decimals and flags are turned
' into text or 1/0 before they are sent.
Imports System.Data.SqlClient
Imports System.Globalization

Partial Public Class DataFunctions
    Implements IDisposable

#Region "Products"

    Public Function Product_SelectByManufacturer(ByVal id As Int32, ByVal sortType As Int32) As DataTable
        'returns datatable with all non-deleted products by manufacturer
        Dim dt As DataTable = New DataTable("Results")
        ' The result starts as an empty table named "Results", so a caller gets zero rows rather
        ' than Nothing when the helper returns no DataSet or a DataSet without tables.
        Dim ds As DataSet = Nothing
        Dim request As DataRequest = New DataRequest
        request.Command = "ixnotro_Products_ByManufacturer_s"
        request.CommandType = CommandType.StoredProcedure
        request.AddParameter("@ID", id)
        request.AddParameter("@SortType", sortType)
        ' Transactional is False on every request built in this file, so none of these calls asks
        ' the helper for a transaction, and a caller that needs several of these writes to succeed
        ' or fail together gets no help from these methods.
        request.Transactional = False
        ' Only the first table is used, and any further result sets the procedure returns are
        ' ignored.
        ds = _Helper.ExecuteDataSet(request)
        If Not ds Is Nothing Then
            If ds.Tables.Count > 0 Then
                dt = ds.Tables(0)
            End If
        End If
        ' Clearing the local reference does not detach dt from that DataSet. A caller that tries
        ' to add the returned table to another DataSet gets an ArgumentException unless it copies
        ' the table or removes it first.
        ds = Nothing
        Return dt
    End Function

    Public Function Product_SelectByManufacturerAdmin(ByVal id As Int32) As DataTable
        'returns datatable with all non-deleted products by manufacturer
        Dim dt As DataTable = New DataTable("Results")
        Dim ds As DataSet = Nothing
        Dim request As DataRequest = New DataRequest
        request.Command = "ixnotro_Products_ByManufacturer_s"
        request.CommandType = CommandType.StoredProcedure
        request.AddParameter("@ID", id)
        request.AddParameter("@Admin", 1)
        request.Transactional = False
        ds = _Helper.ExecuteDataSet(request)
        If Not ds Is Nothing Then
            If ds.Tables.Count > 0 Then
                dt = ds.Tables(0)
            End If
        End If
        ds = Nothing
        Return dt
    End Function

    Public Function Product_SelectByVendor(ByVal id As Int32, ByVal sortType As Int32) As DataTable
        'returns datatable with all non-deleted products by vendor
        Dim dt As DataTable = New DataTable("Results")
        Dim ds As DataSet = Nothing
        Dim request As DataRequest = New DataRequest
        request.Command = "ixnotro_Products_ByVendor_s"
        request.CommandType = CommandType.StoredProcedure
        request.AddParameter("@ID", id)
        ' sortType passes straight through with no range check in this code, so any Int32 value
        ' reaches the procedure as given.
        request.AddParameter("@SortType", sortType)
        request.Transactional = False
        ds = _Helper.ExecuteDataSet(request)
        If Not ds Is Nothing Then
            If ds.Tables.Count > 0 Then
                dt = ds.Tables(0)
            End If
        End If
        ds = Nothing
        Return dt
    End Function

    Public Function Product_SelectByVendorAdmin(ByVal id As Int32) As DataTable
        'returns datatable with all non-deleted products by vendor
        Dim dt As DataTable = New DataTable("Results")
        Dim ds As DataSet = Nothing
        Dim request As DataRequest = New DataRequest
        request.Command = "ixnotro_Products_ByVendor_s"
        request.CommandType = CommandType.StoredProcedure
        request.AddParameter("@ID", id)
        request.AddParameter("@Admin", 1)
        request.Transactional = False
        ds = _Helper.ExecuteDataSet(request)
        If Not ds Is Nothing Then
            If ds.Tables.Count > 0 Then
                dt = ds.Tables(0)
            End If
        End If
        ds = Nothing
        Return dt
    End Function

    Public Function Product_SelectByType(ByVal id As Int32, ByVal sortType As Int32) As DataTable
        'returns datatable with all non-deleted products by Product Type
        Dim dt As DataTable = New DataTable("Results")
        Dim ds As DataSet = Nothing
        Dim request As DataRequest = New DataRequest
        request.Command = "ixnotro_Products_ByType_s"
        request.CommandType = CommandType.StoredProcedure
        request.AddParameter("@ID", id)
        request.AddParameter("@SortType", sortType)
        request.Transactional = False
        ds = _Helper.ExecuteDataSet(request)
        If Not ds Is Nothing Then
            If ds.Tables.Count > 0 Then
                dt = ds.Tables(0)
            End If
        End If
        ds = Nothing
        Return dt
    End Function

    Public Function Product_SelectByType_ADMIN(ByVal id As Int32) As DataTable
        'returns datatable with all non-deleted products by Product Type
        Dim dt As DataTable = New DataTable("Results")
        Dim ds As DataSet = Nothing
        Dim request As DataRequest = New DataRequest
        request.Command = "ixnotro_Products_ByType_s"
        request.CommandType = CommandType.StoredProcedure
        request.AddParameter("@ID", id)
        request.AddParameter("@Admin", 1)
        request.Transactional = False
        ds = _Helper.ExecuteDataSet(request)
        If Not ds Is Nothing Then
            If ds.Tables.Count > 0 Then
                dt = ds.Tables(0)
            End If
        End If
        ds = Nothing
        Return dt
    End Function

    ''' <summary>
    ''' Returns the rows the creation-date procedure selects for startDate. The date is sent as
    ''' text, not as a DateTime parameter.
    ''' </summary>
    Public Function Product_SelectByCreationDate(ByVal startDate As DateTime) As DataTable
        'returns datatable with all non-deleted products after a certain date
        Dim dt As DataTable = New DataTable("Results")
        Dim ds As DataSet = Nothing
        Dim request As DataRequest = New DataRequest
        request.Command = "ixnotro_Products_ByCreationDate_s"
        request.CommandType = CommandType.StoredProcedure
        ' The "s" pattern is the sortable yyyy-MM-ddTHH:mm:ss form, which does not depend on the
        ' culture's date order. It carries no time zone and no fractional seconds, so the
        ' DateTime's Kind is lost and milliseconds are cut off.
        request.AddParameter("@StartDate", startDate.ToString("s", _Culture.DateTimeFormat))
        request.Transactional = False
        ds = _Helper.ExecuteDataSet(request)
        If Not ds Is Nothing Then
            If ds.Tables.Count > 0 Then
                dt = ds.Tables(0)
            End If
        End If
        ds = Nothing
        Return dt
    End Function

    Public Function Product_SelectLatestProducts(ByVal qty As Int32, ByVal sortType As Int32) As DataTable
        'returns datatable with most recently added products
        Dim dt As DataTable = New DataTable("Results")
        Dim ds As DataSet = Nothing
        Dim request As DataRequest = New DataRequest
        request.Command = "ixnotro_Products_Latest_s"
        request.CommandType = CommandType.StoredProcedure
        ' qty is not checked here, so zero or a negative count reaches the procedure unchanged.
        request.AddParameter("@Qty", qty)
        request.AddParameter("@SortType", sortType)
        request.Transactional = False
        ds = _Helper.ExecuteDataSet(request)
        If Not ds Is Nothing Then
            If ds.Tables.Count > 0 Then
                dt = ds.Tables(0)
            End If
        End If
        ds = Nothing
        Return dt
    End Function

#Region " ProductCategory"

    ''' <summary>
    ''' Product IDs are strings throughout this file, unlike the Int32 IDs of choices, images and
    ''' properties, so product lookups go through SelectByStringID with a procedure name.
    ''' </summary>
    Public Function Product_GetCategories(ByVal ID As String) As DataTable
        Return SelectByStringID(ID, "ixnotro_Product_Categories_s")
    End Function

    ''' <summary>
    ''' Same string-ID lookup as Product_GetCategories, but against the non-category procedure.
    ''' </summary>
    Public Function Product_GetNOTCategories(ByVal ID As String) As DataTable
        Return SelectByStringID(ID, "ixnotro_Product_NonCategories_s")
    End Function

#End Region

#Region "Related Items"

    ''' <summary>
    ''' Related items for a product by string ID. The IgnoreInventory variant below differs only in
    ''' the procedure it names.
    ''' </summary>
    Public Function Product_GetRelatedItems(ByVal ID As String) As DataTable
        Return SelectByStringID(ID, "ixnotro_Product_RelatedItems_s")
    End Function

    Public Function Product_GetRelatedItems_IgnoreInventory(ByVal ID As String) As DataTable
        Return SelectByStringID(ID, "ixnotro_Product_RelatedItems_IgnoreInventory_s")
    End Function

    ''' <summary>
    ''' Lookup against the non-related-items procedure with the same string product ID as
    ''' Product_GetRelatedItems.
    ''' </summary>
    Public Function Product_GetNOTRelatedItems(ByVal ID As String) As DataTable
        Return SelectByStringID(ID, "ixnotro_Product_NonRelatedItems_s")
    End Function

    ''' <summary>
    ''' Removes the link between the product ID and itemID. It returns False when the helper reports
    ''' zero affected rows and True for any positive count.
    ''' </summary>
    Public Function Product_DeleteRelatedItem(ByVal ID As String, ByVal itemID As String) As Boolean
        Try
            Dim Success As Boolean = True
            Dim request As DataRequest = New DataRequest
            request.Command = "ixnotro_Product_RelatedItem_d"
            request.CommandType = CommandType.StoredProcedure
            request.AddParameter("@ID", ID)
            request.AddParameter("@ItemID", itemID)
            request.Transactional = False
            ' The helper's count decides the result: any count above zero, such as 1 or 2, gives
            ' True, and 0 or a negative count gives False.
            Dim qty As Int32 = _Helper.ExecuteNonQuery(request)
            If qty > 0 Then
                Success = True
            Else
                Success = False
            End If
            Return Success
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Links itemID to the product ID as a related item. It returns True when the insert reports at
    ''' least one affected row.
    ''' </summary>
    Public Function Product_AddRelatedItem(ByVal ID As String, ByVal itemID As String) As Boolean
        Try
            Dim Success As Boolean = True
            Dim request As DataRequest = New DataRequest
            request.Command = "ixnotro_Product_RelatedItem_i"
            request.CommandType = CommandType.StoredProcedure
            request.AddParameter("@ID", ID)
            request.AddParameter("@ItemID", itemID)
            request.Transactional = False
            Dim qty As Int32 = _Helper.ExecuteNonQuery(request)
            If qty > 0 Then
                Success = True
            Else
                Success = False
            End If
            Return Success
        Catch ex As Exception
            Throw ex
        End Try
    End Function

#End Region

#Region " PropertyValues "

    ''' <summary>
    ''' Reads one property value for a product and property pair. The result is an empty table, not
    ''' Nothing, when the helper returns no tables.
    ''' </summary>
    Public Function Product_GetPropertyValue(ByVal productID As String, ByVal propertyID As Int32) As DataTable
        Dim dt As DataTable = New DataTable("Results")
        Dim ds As DataSet = Nothing
        Dim request As DataRequest = New DataRequest
        request.Command = "ixnotro_ProductPropertyValue_s"
        request.CommandType = CommandType.StoredProcedure
        request.AddParameter("@ProductID", productID)
        request.AddParameter("@PropertyID", propertyID)
        request.Transactional = False
        ds = _Helper.ExecuteDataSet(request)
        If Not ds Is Nothing Then
            If ds.Tables.Count > 0 Then
                dt = ds.Tables(0)
            End If
        End If
        ds = Nothing
        Return dt
    End Function

    ''' <summary>
    ''' Writes propertyValue for the product and property pair through the update procedure. The
    ''' value is always sent as a string, whatever the property's type, so a number or date has to
    ''' be turned into text before this call.
    ''' </summary>
    Public Function Product_SetPropertyValue(ByVal productID As String, ByVal propertyID As Int32, ByVal propertyValue As String) As Boolean
        Try
            Dim Success As Boolean = True
            Dim request As DataRequest = New DataRequest
            request.Command = "ixnotro_ProductPropertyValue_u"
            request.CommandType = CommandType.StoredProcedure
            request.AddParameter("@ProductID", productID)
            request.AddParameter("@PropertyID", propertyID)
            request.AddParameter("@PropertyValue", propertyValue)
            request.Transactional = False
            ' A count of zero gives False, so a caller cannot tell from this result alone whether
            ' the pair was missing or the procedure simply changed nothing.
            Dim qty As Int32 = _Helper.ExecuteNonQuery(request)
            If qty > 0 Then
                Success = True
            Else
                Success = False
            End If
            Return Success
        Catch ex As Exception
            Throw ex
        End Try
    End Function

#End Region 'PropertyValues

#Region " Variants "

    ''' <summary>
    ''' Lists variant products for the given string ID through SelectByStringID.
    ''' </summary>
    Public Function Product_ListVariantProducts(ByVal id As String) As DataTable
        Return SelectByStringID(id, "ixnotro_VariantProducts_s")
    End Function

    ''' <summary>
    ''' Returns every property value row for the product in one call, rather than one call per
    ''' property as Product_GetPropertyValue does.
    ''' </summary>
    Public Function Product_GetAllPropertyValues(ByVal productID As String) As DataTable
        Dim dt As DataTable = New DataTable("Results")
        Dim ds As DataSet = Nothing
        Dim request As DataRequest = New DataRequest
        request.Command = "ixnotro_ProductPropertyValues_ForProduct_s"
        request.CommandType = CommandType.StoredProcedure
        request.AddParameter("@ProductID", productID)
        request.Transactional = False
        ds = _Helper.ExecuteDataSet(request)
        If Not ds Is Nothing Then
            If ds.Tables.Count > 0 Then
                dt = ds.Tables(0)
            End If
        End If
        ds = Nothing
        Return dt
    End Function

    Public Function Product_SetInventoryTo(ByVal productID As String, ByVal qty As Int32) As Boolean
        Dim success As Boolean = False
        Try
            Dim request As DataRequest = New DataRequest
            request.Command = "ixnotro_Product_InventorySet_u"
            request.CommandType = CommandType.StoredProcedure
            request.AddParameter("@ProductID", productID)
            request.AddParameter("@Qty", qty)
            request.Transactional = False
            Dim affectedQty As Int32 = _Helper.ExecuteNonQuery(request)
            If affectedQty > 0 Then
                success = True
            Else
                success = False
            End If
            request = Nothing
        Catch ex As Exception
            Throw ex
        End Try
        Return success
    End Function

#End Region 'Variants

#End Region 'Products

#Region "Product Choices"

    ''' <summary>
    ''' Loads one product choice by its Int32 ID through the shared SelectByID helper.
    ''' </summary>
    Public Function ProductChoice_Load(ByVal id As Int32) As DataTable
        Return SelectByID(id, "ixnotro_ProductChoices_s")
    End Function

    ''' <summary>
    ''' Updates every column of an existing choice in one call. Each field goes out as a parameter,
    ''' so unchanged fields must still be supplied with their current values.
    ''' </summary>
    Public Function ProductChoice_Update(ByVal id As Int32, ByVal propertyName As String, ByVal displayName As String, ByVal typeCode As Int32, ByVal isShared As Boolean, ByVal textRows As Int32, ByVal textColumns As Int32, ByVal textWrap As Boolean, ByVal html As String) As Boolean
        Dim request As DataRequest = New DataRequest
        request.Command = "ixnotro_ProductChoices_u"
        request.CommandType = CommandType.StoredProcedure
        request.AddParameter("@ID", id)
        request.AddParameter("@PropertyName", propertyName)
        request.AddParameter("@DisplayName", displayName)
        request.AddParameter("@TypeCode", typeCode)
        ' Booleans are sent as the integers 1 or 0. The same mapping is used for TextWrap,
        ' Selected, NullItem and the other flags in this file.
        If isShared Then
            request.AddParameter("@Shared", 1)
        Else
            request.AddParameter("@Shared", 0)
        End If
        request.AddParameter("@TextRows", textRows)
        request.AddParameter("@TextColumns", textColumns)
        If textWrap Then
            request.AddParameter("@TextWrap", 1)
        Else
            request.AddParameter("@TextWrap", 0)
        End If
        request.AddParameter("@Html", html)
        request.Transactional = False
        ' True when the update reports one or more affected rows. There is no exception handling
        ' here, so helper errors reach the caller directly.
        Dim qty As Int32 = _Helper.ExecuteNonQuery(request)
        If qty > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Inserts a choice with the same fields as ProductChoice_Update except the ID, and returns the
    ''' ID the procedure reports.
    ''' </summary>
    Public Function ProductChoice_Save(ByVal propertyName As String, ByVal displayName As String, ByVal typeCode As Int32, ByVal isShared As Boolean, ByVal textRows As Int32, ByVal textColumns As Int32, ByVal textWrap As Boolean, ByVal html As String) As Int32
        Dim NewID As Int32 = 0
        Dim request As DataRequest = New DataRequest
        request.Command = "ixnotro_ProductChoices_i"
        request.CommandType = CommandType.StoredProcedure
        request.AddParameter("@PropertyName", propertyName)
        request.AddParameter("@DisplayName", displayName)
        request.AddParameter("@TypeCode", typeCode)
        If isShared Then
            request.AddParameter("@Shared", 1)
        Else
            request.AddParameter("@Shared", 0)
        End If
        request.AddParameter("@TextRows", textRows)
        request.AddParameter("@TextColumns", textColumns)
        If textWrap Then
            request.AddParameter("@TextWrap", 1)
        Else
            request.AddParameter("@TextWrap", 0)
        End If
        request.AddParameter("@Html", html)
        request.Transactional = False
        ' ExecuteAndReadInteger is given the column name NewID to read from the result. NewID
        ' starts at 0 before the call.
        NewID = _Helper.ExecuteAndReadInteger(request, "NewID")
        Return NewID
    End Function

    Public Function ProductChoice_Delete(ByVal id As Int32) As Boolean
        Return DeleteByID(id, "ixnotro_ProductChoices_d")
    End Function

    Public Function ProductChoices_GetShared() As DataTable
        Return RunSelectProcedure("ixnotro_ProductChoices_Shared_s")
    End Function

    ''' <summary>
    ''' Returns the whole DataSet rather than one table, so a caller can read every result set the
    ''' procedure returns for the product.
    ''' </summary>
    Public Function ProductChoices_GetForProduct(ByVal id As String) As DataSet
        Return SelectDataSetByStringID(id, "ixnotro_ProductChoices_ForProduct_s")
    End Function

#Region "ProductChoiceItem"

    ''' <summary>
    ''' Loads one choice item by Int32 ID. Items carry the choiceID they belong to, as the update
    ''' and save calls below show.
    ''' </summary>
    Public Function ProductChoiceItem_Load(ByVal id As Int32) As DataTable
        Return SelectByID(id, "ixnotro_ProductChoices_Item_s")
    End Function

    ''' <summary>
    ''' Rewrites all fields of a choice item, including its choiceID, its four decimal adjustments
    ''' and its Selected and NullItem flags.
    ''' </summary>
    Public Function ProductChoiceItem_Update(ByVal id As Int32, ByVal choiceID As Int32, ByVal displayText As String, ByVal displayValue As String, ByVal sortOrder As Int32, ByVal selected As Boolean, ByVal imageURL As String, ByVal priceAdjustment As Decimal, ByVal costadjustment As Decimal, ByVal shippingCostAdjustment As Decimal, ByVal weightAdjustment As Decimal, ByVal nullItem As Boolean) As Boolean
        Dim request As DataRequest = New DataRequest
        request.Command = "ixnotro_ProductChoices_Item_u"
        request.CommandType = CommandType.StoredProcedure
        request.AddParameter("@ID", id)
        request.AddParameter("@choiceID", choiceID)
        request.AddParameter("@DisplayText", displayText)
        request.AddParameter("@DisplayValue", displayValue)
        request.AddParameter("@SortOrder", sortOrder)
        If selected Then
            request.AddParameter("@Selected", 1)
        Else
            request.AddParameter("@Selected", 0)
        End If
        request.AddParameter("@imageURL", imageURL)
        ' Adjustments go out as fixed-point text in _Culture's number format. With two decimal
        ' digits and a period separator, 1.5 becomes "1.50" and 2.349 becomes "2.35", so digits
        ' beyond the culture's decimal count are rounded away before the procedure sees them.
        request.AddParameter("@priceAdjustment", priceAdjustment.ToString("F", _Culture.NumberFormat))
        request.AddParameter("@costAdjustment", costadjustment.ToString("F", _Culture.NumberFormat))
        request.AddParameter("@ShippingCostAdjustment", shippingCostAdjustment.ToString("F", _Culture.NumberFormat))
        request.AddParameter("@WeightAdjustment", weightAdjustment.ToString("F", _Culture.NumberFormat))
        If nullItem Then
            request.AddParameter("@NullItem", 1)
        Else
            request.AddParameter("@NullItem", 0)
        End If
        request.Transactional = False
        Dim qty As Int32 = _Helper.ExecuteNonQuery(request)
        If qty > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Changes only the sort order of an item. Just the ID and the new order are sent, so
    ''' reordering does not require resending the whole item.
    ''' </summary>
    Public Function ProductChoiceItem_UpdateSortOrder(ByVal id As Int32, ByVal sortOrder As Int32) As Boolean
        Dim request As DataRequest = New DataRequest
        request.Command = "ixnotro_ProductChoices_Item_SortOrder_u"
        request.CommandType = CommandType.StoredProcedure
        request.AddParameter("@ID", id)
        request.AddParameter("@SortOrder", sortOrder)
        request.Transactional = False
        Dim qty As Int32 = _Helper.ExecuteNonQuery(request)
        If qty > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function ProductChoiceItem_Save(ByVal choiceID As Int32, ByVal displayText As String, ByVal displayValue As String, ByVal sortOrder As Int32, ByVal selected As Boolean, ByVal imageURL As String, ByVal priceAdjustment As Decimal, ByVal costadjustment As Decimal, ByVal shippingCostAdjustment As Decimal, ByVal weightAdjustment As Decimal, ByVal nullItem As Boolean) As Int32
        Dim NewID As Int32 = 0
        Dim request As DataRequest = New DataRequest
        request.Command = "ixnotro_ProductChoices_Item_i"
        request.CommandType = CommandType.StoredProcedure
        request.AddParameter("@choiceID", choiceID)
        request.AddParameter("@DisplayText", displayText)
        request.AddParameter("@DisplayValue", displayValue)
        request.AddParameter("@SortOrder", sortOrder)
        If selected Then
            request.AddParameter("@Selected", 1)
        Else
            request.AddParameter("@Selected", 0)
        End If
        request.AddParameter("@imageURL", imageURL)
        request.AddParameter("@priceAdjustment", priceAdjustment.ToString("F", _Culture.NumberFormat))
        request.AddParameter("@costAdjustment", costadjustment.ToString("F", _Culture.NumberFormat))
        request.AddParameter("@ShippingCostAdjustment", shippingCostAdjustment.ToString("F", _Culture.NumberFormat))
        request.AddParameter("@WeightAdjustment", weightAdjustment.ToString("F", _Culture.NumberFormat))
        If nullItem Then
            request.AddParameter("@NullItem", 1)
        Else
            request.AddParameter("@NullItem", 0)
        End If
        request.Transactional = False
        NewID = _Helper.ExecuteAndReadInteger(request, "NewID")
        Return NewID
    End Function

    Public Function ProductChoiceItem_Delete(ByVal id As Int32) As Boolean
        Return DeleteByID(id, "ixnotro_ProductChoices_Item_d")
    End Function

    ''' <summary>
    ''' Items for a product are keyed by the string product ID, while ProductChoiceItem_GetForChoice
    ''' below takes an Int32 choice ID.
    ''' </summary>
    Public Function ProductChoiceItem_GetForProduct(ByVal id As String) As DataTable
        Return SelectByStringID(id, "ixnotro_ProductChoices_Item_ForProduct_s")
    End Function

    Public Function ProductChoiceItem_GetForChoice(ByVal id As Int32) As DataTable
        Return SelectByID(id, "ixnotro_ProductChoices_Item_ForChoice_s")
    End Function

#End Region

#Region "ProductXProductChoice"

    ''' <summary>
    ''' Changes the sort order of a choice already linked to a product. Success starts as False, and
    ''' only a positive affected count sets it.
    ''' </summary>
    Public Function ProductXProductChoice_Update(ByVal productID As String, ByVal productChoiceID As Int32, ByVal sortOrder As Int32) As Boolean
        Dim Success As Boolean = False
        Dim request As DataRequest = New DataRequest
        request.Command = "ixnotro_ProductXProductChoices_u"
        request.CommandType = CommandType.StoredProcedure
        request.AddParameter("@ProductID", productID)
        request.AddParameter("@ProductChoiceID", productChoiceID)
        request.AddParameter("@SortOrder", sortOrder)
        request.Transactional = False
        ' Unlike the Try-wrapped methods above, this call has no handler, but the outcome is the
        ' same: helper exceptions reach the caller.
        Dim qty As Int32 = _Helper.ExecuteNonQuery(request)
        If qty > 0 Then
            Success = True
        End If
        Return Success
    End Function

    ''' <summary>
    ''' Links a choice to a product and returns False when the insert reports zero rows. The pair of
    ''' a string product ID and an Int32 choice ID identifies the link in add, update and delete.
    ''' </summary>
    Public Function ProductXProductChoice_Add(ByVal productID As String, ByVal productChoiceID As Int32) As Boolean
        Dim Success As Boolean = False
        Dim request As DataRequest = New DataRequest
        request.Command = "ixnotro_ProductXProductChoices_i"
        request.CommandType = CommandType.StoredProcedure
        request.AddParameter("@ProductID", productID)
        request.AddParameter("@ProductChoiceID", productChoiceID)
        request.Transactional = False
        Dim qty As Int32 = _Helper.ExecuteNonQuery(request)
        If qty > 0 Then
            Success = True
        End If
        Return Success
    End Function

    ''' <summary>
    ''' Unlinks a choice from a product using the same pair of keys as the add and update calls.
    ''' </summary>
    Public Function ProductXProductChoice_Delete(ByVal productID As String, ByVal productChoiceID As Int32) As Boolean
        Dim Success As Boolean = False
        Dim request As DataRequest = New DataRequest
        request.Command = "ixnotro_ProductXProductChoices_d"
        request.CommandType = CommandType.StoredProcedure
        request.AddParameter("@ProductID", productID)
        request.AddParameter("@ProductChoiceID", productChoiceID)
        request.Transactional = False
        Dim qty As Int32 = _Helper.ExecuteNonQuery(request)
        If qty > 0 Then
            Success = True
        End If
        Return Success
    End Function

#End Region

#End Region

#Region "ProductImage"

    Public Function ProductImage_Load(ByVal id As Int32) As DataTable
        Return SelectByID(id, "ixnotro_ProductImage_s")
    End Function

    ''' <summary>
    ''' Lists a product's images. The fallback table here is named "Result", not "Results", and ds
    ''' is not cleared before returning.
    ''' </summary>
    Public Function ProductImage_GetImagesByProduct(ByVal productID As String) As DataTable
        Dim dt As DataTable = New DataTable("Result")
        Dim ds As DataSet = Nothing
        Dim request As DataRequest = New DataRequest
        request.Command = "ixnotro_ProductImage_ByProduct_s"
        request.AddParameter("@ProductID", productID)
        request.CommandType = CommandType.StoredProcedure
        request.Transactional = False
        ds = _Helper.ExecuteDataSet(request)
        If Not ds Is Nothing Then
            If ds.Tables.Count > 0 Then
                dt = ds.Tables(0)
            End If
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Inserts an image row for the product and returns its new ID from the NewID column.
    ''' </summary>
    Public Function ProductImage_Save(ByVal productID As String, ByVal fileName As String, ByVal caption As String) As Int32
        Dim NewID As Int32 = 0
        Dim request As DataRequest = New DataRequest
        request.Command = "ixnotro_ProductImage_i"
        request.CommandType = CommandType.StoredProcedure
        request.AddParameter("@ProductID", productID)
        request.AddParameter("@FileName", fileName)
        request.AddParameter("@Caption", caption)
        request.Transactional = False
        NewID = _Helper.ExecuteAndReadInteger(request, "NewID")
        Return NewID
    End Function

    Public Function ProductImage_Update(ByVal id As Int32, ByVal productID As String, ByVal fileName As String, ByVal caption As String) As Boolean
        Try
            Dim Success As Boolean = True
            Dim request As DataRequest = New DataRequest
            request.Command = "ixnotro_ProductImage_u"
            request.CommandType = CommandType.StoredProcedure
            request.AddParameter("@ImageID", id)
            request.AddParameter("@ProductID", productID)
            request.AddParameter("@FileName", fileName)
            request.AddParameter("@Caption", caption)
            request.Transactional = False
            Dim qty As Int32 = _Helper.ExecuteNonQuery(request)
            If qty > 0 Then
                Success = True
            Else
                Success = False
            End If
            Return Success
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function ProductImage_Delete(ByVal id As Int32) As Boolean
        Return DeleteByID(id, "ixnotro_ProductImage_d")
    End Function

#End Region

#Region "ProductInventory"

    Public Function ProductInventory_GetByProductID(ByVal productID As String) As DataTable
        Return SelectByStringID(productID, "ixnotro_ProductInventory_ForProduct_s")
    End Function

    ''' <summary>
    ''' Adds an inventory row for the product under inventoryKey, with a quantity and a SKU. It
    ''' returns True when at least one affected row is reported.
    ''' </summary>
    Public Function ProductInventory_Save(ByVal productID As String, ByVal inventoryKey As String, ByVal qty As Int32, ByVal sku As String) As Boolean
        Dim success As Boolean = False
        Try
            Dim request As DataRequest = New DataRequest
            request.Command = "ixnotro_ProductInventory_i"
            request.CommandType = CommandType.StoredProcedure
            request.AddParameter("@ProductID", productID)
            request.AddParameter("@InventoryKey", inventoryKey)
            request.AddParameter("@Qty", qty)
            request.AddParameter("@SKU", sku)
            request.Transactional = False
            Dim affectedQty As Int32 = _Helper.ExecuteNonQuery(request)
            If affectedQty > 0 Then
                success = True
            Else
                success = False
            End If
            request = Nothing
        Catch ex As Exception
            Throw ex
        End Try
        Return success
    End Function

    ''' <summary>
    ''' Sends the same four parameters as ProductInventory_Save, but to the update procedure.
    ''' </summary>
    Public Function ProductInventory_Update(ByVal productID As String, ByVal inventoryKey As String, ByVal qty As Int32, ByVal sku As String) As Boolean
        Dim success As Boolean = False
        Try
            Dim request As DataRequest = New DataRequest
            request.Command = "ixnotro_ProductInventory_u"
            request.CommandType = CommandType.StoredProcedure
            request.AddParameter("@ProductID", productID)
            request.AddParameter("@InventoryKey", inventoryKey)
            request.AddParameter("@Qty", qty)
            request.AddParameter("@SKU", sku)
            request.Transactional = False
            Dim affectedQty As Int32 = _Helper.ExecuteNonQuery(request)
            If affectedQty > 0 Then
                success = True
            Else
                success = False
            End If
            request = Nothing
        Catch ex As Exception
            Throw ex
        End Try
        Return success
    End Function

    ''' <summary>
    ''' Removes the product's inventory rows by its string ID. The Boolean comes from
    ''' DeleteByStringID.
    ''' </summary>
    Public Function ProductInventory_DeleteByProductID(ByVal productID As String) As Boolean
        Return DeleteByStringID(productID, "ixnotro_ProductInventory_ForProduct_d")
    End Function

    ''' <summary>
    ''' Returns the low-stock report as a full DataSet, so every result set the procedure produces
    ''' is available.
    ''' </summary>
    Public Function ProductInventory_LowStockReport() As DataSet
        Return RunSelectProcedureAsDataSet("ixnotro_Products_LowStock_s")
    End Function

    Public Function ProductInventory_AdjustProductQty(ByVal productID As String, ByVal adjustment As Int32) As Boolean
        Dim success As Boolean = False
        Try
            Dim request As DataRequest = New DataRequest
            request.Command = "ixnotro_Product_InventoryAdjustment_u"
            request.CommandType = CommandType.StoredProcedure
            request.AddParameter("@ProductID", productID)
            request.AddParameter("@Adjustment", adjustment)
            request.Transactional = False
            Dim affectedQty As Int32 = _Helper.ExecuteNonQuery(request)
            If affectedQty > 0 Then
                success = True
            Else
                success = False
            End If
            request = Nothing
        Catch ex As Exception
            Throw ex
        End Try
        Return success
    End Function

    ''' <summary>
    ''' Keyed form of the adjustment. It also sends inventoryKey, the same key used by
    ''' ProductInventory_Save and ProductInventory_Update.
    ''' </summary>
    Public Function ProductInventory_AdjustProductKeyQty(ByVal productID As String, ByVal inventoryKey As String, ByVal adjustment As Int32) As Boolean
        Dim success As Boolean = False
        Try
            Dim request As DataRequest = New DataRequest
            request.Command = "ixnotro_Product_InventoryKeyAdjustment_u"
            request.CommandType = CommandType.StoredProcedure
            request.AddParameter("@ProductID", productID)
            request.AddParameter("@InventoryKey", inventoryKey)
            request.AddParameter("@Adjustment", adjustment)
            request.Transactional = False
            Dim affectedQty As Int32 = _Helper.ExecuteNonQuery(request)
            If affectedQty > 0 Then
                success = True
            Else
                success = False
            End If
            request = Nothing
        Catch ex As Exception
            Throw ex
        End Try
        Return success
    End Function

#End Region

#Region "ProductProperty"

    Public Function ProductProperty_Load(ByVal id As Int32) As DataTable
        Return SelectByID(id, "ixnotro_ProductProperty_s")
    End Function

    ''' <summary>
    ''' Rewrites a product property's definition. Both display flags are sent as 1 or 0, and
    ''' cultureCode and defaultValue are passed through as text.
    ''' </summary>
    Public Function ProductProperty_Update(ByVal id As Int32, ByVal propertyName As String, ByVal displayName As String, ByVal displayOnSite As Boolean, ByVal displayToDropShipper As Boolean, ByVal typeCode As Int32, ByVal defaultValue As String, ByVal cultureCode As String) As Boolean
        Dim request As DataRequest = New DataRequest
        request.Command = "ixnotro_ProductProperty_u"
        request.CommandType = CommandType.StoredProcedure
        request.AddParameter("@ID", id)
        request.AddParameter("@PropertyName", propertyName)
        request.AddParameter("@DisplayName", displayName)
        If displayOnSite Then
            request.AddParameter("@DisplayOnSite", 1)
        Else
            request.AddParameter("@DisplayOnSite", 0)
        End If
        If displayToDropShipper Then
            request.AddParameter("@DisplayToDropShipper", 1)
        Else
            request.AddParameter("@DisplayToDropShipper", 0)
        End If
        request.AddParameter("@TypeCode", typeCode)
        request.AddParameter("@DefaultValue", defaultValue)
        request.AddParameter("@CultureCode", cultureCode)
        request.Transactional = False
        Dim qty As Int32 = _Helper.ExecuteNonQuery(request)
        If qty > 0 Then
            request = Nothing
            Return True
        Else
            request = Nothing
            Return False
        End If
    End Function

    ''' <summary>
    ''' Tells whether a property name is already in use. It returns True when the first result table
    ''' has at least one row, and False when the helper returns nothing, no tables or an empty
    ''' table.
    ''' </summary>
    Public Function ProductProperty_Exists(ByVal requestedName As String) As Boolean
        Dim result As Boolean = False
        Dim request As DataRequest = New DataRequest()
        request.Command = "ixnotro_ProductProperty_Exists_s"
        request.CommandType = CommandType.StoredProcedure
        request.AddParameter("@PropertyName", requestedName)
        request.Transactional = False
        Dim status As DataSet = _Helper.ExecuteDataSet(request)
        If Not status Is Nothing Then
            If status.Tables.Count > 0 Then
                If status.Tables(0).Rows.Count > 0 Then
                    result = True
                End If
            End If
        End If
        status = Nothing
        request = Nothing
        Return result
    End Function

    ''' <summary>
    ''' Inserts a property with the same fields as ProductProperty_Update except the ID. Nothing in
    ''' this method checks for a duplicate name, so ProductProperty_Exists is the call for that.
    ''' </summary>
    Public Function ProductProperty_Save(ByVal propertyName As String, ByVal displayName As String, ByVal displayOnSite As Boolean, ByVal displayToDropShipper As Boolean, ByVal typeCode As Int32, ByVal defaultValue As String, ByVal cultureCode As String) As Int32
        Dim NewID As Int32 = 0
        Dim request As DataRequest = New DataRequest
        request.Command = "ixnotro_ProductProperty_i"
        request.CommandType = CommandType.StoredProcedure
        request.AddParameter("@PropertyName", propertyName)
        request.AddParameter("@DisplayName", displayName)
        If displayOnSite Then
            request.AddParameter("@DisplayOnSite", 1)
        Else
            request.AddParameter("@DisplayOnSite", 0)
        End If
        If displayToDropShipper Then
            request.AddParameter("@DisplayToDropShipper", 1)
        Else
            request.AddParameter("@DisplayToDropShipper", 0)
        End If
        request.AddParameter("@TypeCode", typeCode)
        request.AddParameter("@DefaultValue", defaultValue)
        request.AddParameter("@CultureCode", cultureCode)
        request.Transactional = False
        NewID = _Helper.ExecuteAndReadInteger(request, "NewID")
        Return NewID
    End Function

    Public Function ProductProperty_Delete(ByVal id As Int32) As Boolean
        Return DeleteByID(id, "ixnotro_ProductProperty_d")
    End Function

    Public Function ProductProperty_GetAll() As DataTable
        Return RunSelectProcedure("ixnotro_ProductProperty_All_s")
    End Function

    ''' <summary>
    ''' The property ID is taken as a string here, although the other property calls use Int32.
    ''' </summary>
    Public Function ProductProperty_GetChoices(ByVal id As String) As DataTable
        Return SelectByStringID(id, "ixnotro_ProductPropertyChoicesForProperty_s")
    End Function

    Public Function ProductProperty_DeleteChoice(ByVal choiceID As Int32) As Boolean
        Return DeleteByID(choiceID, "ixnotro_ProductPropertyChoice_d")
    End Function

    ''' <summary>
    ''' Adds a choice to a property and returns True only when the NewID read back is above zero.
    ''' The new ID itself is not passed back to the caller.
    ''' </summary>
    Public Function ProductProperty_AddChoice(ByVal productPropertyID As Int32, ByVal choiceName As String, ByVal sortOrder As Int32) As Boolean
        Dim newID As Int32 = 0
        Dim request As DataRequest = New DataRequest
        request.Command = "ixnotro_ProductPropertyChoice_i"
        request.CommandType = CommandType.StoredProcedure
        request.AddParameter("@ProductPropertyID", productPropertyID)
        request.AddParameter("@ChoiceName", choiceName)
        request.AddParameter("@SortOrder", sortOrder)
        request.Transactional = False
        newID = _Helper.ExecuteAndReadInteger(request, "NewID")
        If newID > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function ProductProperty_UpdateChoiceSortOrder(ByVal choiceID As Int32, ByVal sortOrder As Int32) As Boolean
        Dim request As DataRequest = New DataRequest
        request.Command = "ixnotro_ProductPropertyChoice_u"
        request.CommandType = CommandType.StoredProcedure
        request.AddParameter("@ID", choiceID)
        request.AddParameter("@SortOrder", sortOrder)
        request.Transactional = False
        Dim qty As Int32 = _Helper.ExecuteNonQuery(request)
        If qty > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region

#Region "ProductReview"

    Public Function ProductReview_Load(ByVal id As Int32) As DataTable
        Return SelectByID(id, "ixnotro_ProductReview_s")
    End Function

    ''' <summary>
    ''' Returns the helper's DataSet unchanged, with no empty-table fallback, so callers check for
    ''' Nothing and for tables themselves. showNotApproved goes out as 1 or 0.
    ''' </summary>
    Public Function ProductReview_GetByProduct(ByVal productID As String, ByVal showNotApproved As Boolean) As DataSet
        Dim ds As DataSet
        Dim request As DataRequest = New DataRequest
        request.Command = "ixnotro_ProductReviewByProduct_s"
        request.AddParameter("@ProductID", productID)
        If showNotApproved Then
            request.AddParameter("@ShowNotApproved", 1)
        Else
            request.AddParameter("@ShowNotApproved", 0)
        End If
        request.CommandType = CommandType.StoredProcedure
        request.Transactional = False
        ds = _Helper.ExecuteDataSet(request)
        Return ds
    End Function

    ''' <summary>
    ''' User counterpart of ProductReview_GetByProduct, with the same flag handling and the same
    ''' DataSet return.
    ''' </summary>
    Public Function ProductReview_GetByUser(ByVal userID As Int32, ByVal showNotApproved As Boolean) As DataSet
        Dim ds As DataSet
        Dim request As DataRequest = New DataRequest
        request.Command = "ixnotro_ProductReviewByUser_s"
        request.AddParameter("@UserID", userID)
        If showNotApproved Then
            request.AddParameter("@ShowNotApproved", 1)
        Else
            request.AddParameter("@ShowNotApproved", 0)
        End If
        request.CommandType = CommandType.StoredProcedure
        request.Transactional = False
        ds = _Helper.ExecuteDataSet(request)
        Return ds
    End Function

    ''' <summary>
    ''' Lists reviews awaiting approval, as a DataSet with no fallback and no parameters.
    ''' </summary>
    Public Function ProductReview_GetNotApproved() As DataSet
        Dim ds As DataSet
        Dim request As DataRequest = New DataRequest
        request.Command = "ixnotro_ProductReviewNotApproved_s"
        request.CommandType = CommandType.StoredProcedure
        request.Transactional = False
        ds = _Helper.ExecuteDataSet(request)
        Return ds
    End Function

    ''' <summary>
    ''' Inserts a review and returns its new ID. reviewDate goes out in the same sortable "s" text
    ''' as the creation-date search, approved goes out as 1 or 0, and rating and karma are sent as
    ''' given, with no range check here.
    ''' </summary>
    Public Function ProductReview_Save(ByVal productID As String, ByVal userID As Int32, ByVal reviewDate As DateTime, ByVal rating As Int32, ByVal karma As Int32, ByVal description As String, ByVal approved As Boolean) As Int32
        Dim NewID As Int32 = 0
        Dim request As DataRequest = New DataRequest
        request.Command = "ixnotro_ProductReview_i"
        request.CommandType = CommandType.StoredProcedure
        request.AddParameter("@ProductID", productID)
        request.AddParameter("@UserID", userID)
        request.AddParameter("@ReviewDate", reviewDate.ToString("s", _Culture.DateTimeFormat))
        request.AddParameter("@Rating", rating)
        request.AddParameter("@Karma", karma)
        request.AddParameter("@Description", description)
        If approved Then
            request.AddParameter("@Approved", 1)
        Else
            request.AddParameter("@Approved", 0)
        End If
        request.Transactional = False
        NewID = _Helper.ExecuteAndReadInteger(request, "NewID")
        Return NewID
    End Function

#End Region

End Class
