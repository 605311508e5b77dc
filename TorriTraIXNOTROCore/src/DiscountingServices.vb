#Region " Namespaces "
Imports TorriTra.Utilities
Imports TorriTra.IXNOTRO.Core.Discounting
Imports TorriTra.IXNOTRO.Core.Catalog
Imports TorriTra.IXNOTRO.Core.Orders
#End Region

''' <summary>
''' Allows interaction with the discount engine for a store.  This object serves as the central entry point to all store discounts.
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class DiscountingServices

#Region " Shared Methods "
    ' this function applies all volume discounts to all line items
    ' you should always call this function first, once before any additional saleable discounts are applied, otherwise the items may contain a discounted price already
    ' when the volume discount is calculated.  If this function is alledged to ignore any other modifications to price before it is calculated.
    Friend Shared Function CalculateDiscountsForOrder(ByRef o As Order) As Boolean
        Dim success As Boolean = True

        Dim iQty As Integer

        Dim orderSubTotal As Decimal

        If o.Items IsNot Nothing Then

            ' accumulates the saveings for each line item with volume pricing
            Dim saving As Decimal

            Dim lItem As Integer
            ' Each pass rebuilds AdjustedSitePrice from SitePrice. Running this again
            ' therefore starts every line from its undiscounted price instead of building on
            ' earlier product discounts.
            For lItem = 0 To o.Items.Length - 1
                iQty = 0
                ' counts the qtys of all items in the order that share the same
                ' product id.  
                Dim iItem As Integer
                For iItem = 0 To o.Items.Length - 1
                    ' The volume tier is chosen by the total quantity of this product across
                    ' every line, not by this line's own Qty. Two lines of one product with
                    ' Qty 3 and 4 both look up the tier for 7.
                    If o.Items(iItem).ProductID = o.Items(lItem).ProductID Then
                        iQty += o.Items(iItem).Qty
                    End If
                Next

                saving = 0D
                ' accumulates the savings for each line item

                orderSubTotal = o.Items(lItem).OriginalBasePrice

                ' price to apply to current line item
                Dim priceQ1 As Decimal = orderSubTotal
                ' The lookup uses the combined quantity. With no matching row, priceQ1 stays
                ' at the base price and the saving stays 0.
                Dim volumes As DataSet = CatalogServices.ProductVolumeDiscounts.GetByQtyForProduct(iQty, o.Items(lItem).ProductID)
                If Not volumes Is Nothing AndAlso volumes.Tables.Count > 0 AndAlso volumes.Tables(0).Rows.Count > 0 Then
                    ' Only the first row is read, so the data layer's row order decides the
                    ' tier when several rows match.
                    priceQ1 = CType(volumes.Tables(0).Rows(0).Item("Price"), Decimal)
                    ' The saving is measured against OriginalBasePrice but subtracted from
                    ' SitePrice. A base of 10, a tier price of 8 and a site price of 9 give an
                    ' adjusted price of 7. A tier price at or above the base gives no saving.
                    If priceQ1 < orderSubTotal Then
                        saving = orderSubTotal - priceQ1 ' save difference to be subtracted from the site price
                    End If
                End If

                ' this is right, been checked
                ' subtactes the saving from the quantity 1 price, this only occurs if a volume discount exists for this row
                o.Items(lItem).AdjustedSitePrice = o.Items(lItem).SitePrice - saving

                ' make sure item is not negative
                If o.Items(lItem).AdjustedSitePrice < 0D Then
                    o.Items(lItem).AdjustedSitePrice = 0D
                End If
                o.Items(lItem).LineTotal = o.Items(lItem).Qty * o.Items(lItem).AdjustedSitePrice

                ' Each line is saved right after its volume price is set, before any order or
                ' product discount runs.
                OrderServices.OrderItems.Update(o.Items(lItem))

                ' reset quantity accumulator
                iQty = 0
                ' this items discounts have been applied so no need to lopp again
            Next
        End If

        Dim discounts() As Discount = DiscountingServices.Discounts.ListDiscounts()
        If Not discounts Is Nothing Then
            ' reset to zero
            o.OrderDiscountsTotal = 0
            ' Step 3: Loop through ORDER total discounts and accumulate the amounts, making sure the
            ' order qualifies for the discount threshold and adding that to the total.
            Dim d As Integer
            ' ApplyDiscountToOrder adds to OrderDiscountsTotal with +=, so the reset above
            ' keeps a second call from doubling the order discount. Product discounts applied
            ' here subtract from the AdjustedSitePrice values the volume loop just set, which
            ' is why that loop runs first.
            For d = 0 To discounts.Length - 1
                DiscountingServices.Discounts.ApplyDiscountToOrder(o, discounts(d))
            Next d

        End If

        ' No path sets success to False, so this always returns True.
        Return success
    End Function
#End Region

    ''' <summary>
    ''' The class holds only shared members, and the private constructor prevents instances.
    ''' </summary>
    Private Sub New()
    End Sub

#Region "Pricing Levels"
    ''' <summary>
    ''' Provides access to methods for calculating and interacting with product pricing levels. Pricing levels are a group of
    ''' pricing adjustments made to a product's default selling price and can be leveraged to create discounts for a group
    ''' of users.
    ''' </summary>
    ''' <remarks></remarks>
    Public NotInheritable Class PricingLevels

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns a complete list of pricing levels for the store.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetAll() As PricingLevel()
            ' The array always has ten slots. They are filled only when the table has at least
            ' ten rows; otherwise every slot is Nothing. Rows past the tenth are ignored.
            Dim returnArray(9) As PricingLevel
            Dim df As New DataLayer.DataFunctions(WebAppSettings.ConnectionString)
            Dim dt As DataTable = df.PricingLevels_GetAll()
            If Not dt Is Nothing AndAlso dt.Rows.Count > 9 Then
                Dim i As Integer
                For i = 0 To 9
                    returnArray(i) = New PricingLevel
                    returnArray(i).PricingLevel = CType(dt.Rows(i)("PricingLevel"), Integer)
                    returnArray(i).PricingType = CType(dt.Rows(i)("PricingType"), SaleDiscountType)
                    returnArray(i).Amount = CType(dt.Rows(i)("Amount"), Decimal)
                Next
            End If
            df.Dispose()
            df = Nothing
            dt = Nothing

            Return returnArray
        End Function

        ''' <summary>
        ''' Updates all pricing levels for store.  This functionality works a little different than most data object and it's 
        ''' intended to be that way.  Because pricing levels are statically define rows (ie: there are always 10 rows of pricing
        ''' levels for the store) it seemed to make more sense to make a single method for updating all levels instead of 
        ''' individually updating each level's objects.
        ''' </summary>
        ''' <param name="levels">An array of type PricingLevel() containing one object for each pricing level.</param>
        ''' <returns>Boolean</returns>
        ''' <remarks></remarks>
        Public Shared Function Update(ByRef levels() As PricingLevel) As Boolean
            ' Fewer than ten levels is rejected before the database is touched.
            If levels.Length < 10 Then Return False
            Dim df As New DataLayer.DataFunctions(WebAppSettings.ConnectionString)
            ' The PricingLevel field of each element is not sent. Array position alone decides
            ' which level an element updates, and only the first ten elements are used.
            Dim returnVal As Boolean = df.PricingLevels_Update(CInt(levels(0).PricingType), levels(0).Amount, CInt(levels(1).PricingType), levels(1).Amount, CInt(levels(2).PricingType), levels(2).Amount, CInt(levels(3).PricingType), levels(3).Amount, CInt(levels(4).PricingType), levels(4).Amount, CInt(levels(5).PricingType), levels(5).Amount, CInt(levels(6).PricingType), levels(6).Amount, CInt(levels(7).PricingType), levels(7).Amount, CInt(levels(8).PricingType), levels(8).Amount, CInt(levels(9).PricingType), levels(9).Amount)
            df.Dispose()
            df = Nothing

            Return returnVal
        End Function

        ''' <summary>
        ''' Applies a pricing level to the product date passed as a parameter. The pricing level indicates which level of pricing should be applied and
        ''' the product defines the product to which the price should be applied.
        ''' </summary>
        ''' <param name="level">An initialized instance of a PricingLevel object.</param>
        ''' <param name="p">An initialized instance of a Product object.</param>
        ''' <remarks></remarks>
        Public Shared Sub ApplyPricingLevelToProduct(ByRef level As PricingLevel, ByRef p As Product)
            ' Percentage amounts are whole numbers. PercentageOffSitePrice 15 on a site price
            ' of 40 gives 34, and PercentageAboveCost 20 on a cost of 50 gives 60. The
            ' SitePrice cases start from the current SitePrice, so applying a level twice
            ' compounds.
            Select Case level.PricingType
                Case SaleDiscountType.DollarAboveCost
                    p.SitePrice = p.SiteCost + level.Amount
                Case SaleDiscountType.DollarOffListPrice
                    p.SitePrice = p.ListPrice - level.Amount
                Case SaleDiscountType.DollarOffSitePrice
                    p.SitePrice = p.SitePrice - level.Amount
                Case SaleDiscountType.PercentageAboveCost
                    p.SitePrice = p.SiteCost + ((level.Amount / 100) * p.SiteCost)
                Case SaleDiscountType.PercentageOffListPrice
                    p.SitePrice = p.ListPrice - ((level.Amount / 100) * p.ListPrice)
                Case SaleDiscountType.PercentageOffSitePrice
                    p.SitePrice = p.SitePrice - ((level.Amount / 100) * p.SitePrice)
            End Select
            ' The cost floor applies unless PricingLevelsBelowCostAllowed is set, and the zero
            ' floor after it applies either way. A type not listed leaves SitePrice unchanged
            ' but still passes through both floors.
            If p.SitePrice < p.SiteCost And Not WebAppSettings.PricingLevelsBelowCostAllowed Then
                p.SitePrice = p.SiteCost
            End If
            If p.SitePrice < 0 Then p.SitePrice = 0
        End Sub

    End Class
#End Region

#Region " Sales "
    ''' <summary>
    ''' Provides access to methods for interacting with sales for the store.  Sales can be defined to work on the entire 
    ''' store, a specific category or individual product.
    ''' </summary>
    ''' <remarks></remarks>
    Public NotInheritable Class Sales

        Private Sub New()
        End Sub

        Private Shared Sub LoadSales(ByRef outList As ArrayList)
            outList.Clear()
            Dim adapter As New Sale
            Dim dt As DataTable = adapter.AllToDataTable()
            If dt Is Nothing = False Then
                Dim i As Integer
                For i = 0 To dt.Rows.Count - 1
                    Dim s As New Sale
                    ' Each sale is reloaded by its ID, and rows whose Load fails are dropped
                    ' from the list.
                    If s.Load(CType(dt.Rows(i).Item("ID"), Integer)) Then
                        outList.Add(s)
                    End If
                    s = Nothing
                Next
            End If
            dt = Nothing
        End Sub

        ''' <summary>
        ''' Returns an array of fully populated sale objects.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function ListSales() As Sale()
            Dim l As New ArrayList
            Dim i As Integer
            LoadSales(l)

            ' With no sales the upper bound is -1, which declares an empty array. Callers can
            ' therefore loop without a Nothing check.
            Dim outArray(l.Count - 1) As Sale
            For i = 0 To l.Count - 1
                outArray(i) = CType(l.Item(i), Sale)
            Next
            Return outArray
        End Function

        ''' <summary>
        ''' Returns all sales as a datatable.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function ToDataTable() As DataTable
            Dim s As Sale = New Sale
            Return s.AllToDataTable()
        End Function

        Friend Shared Sub ApplySalesPrice(ByVal p As Product)

            Dim sales() As Sale = ListSales()
            Dim i As Integer

            ' Every sale is offered the product, in list order. Whether a sale changes it is
            ' decided inside Sale.ApplyToProduct.
            For i = 0 To sales.Length - 1
                sales(i).ApplyToProduct(p)
            Next

            sales = Nothing

        End Sub

        ''' <summary>
        ''' Creates a new Sale record in the data store and returns an object reference as a sale object.
        ''' </summary>
        ''' <returns>Sale</returns>
        ''' <remarks></remarks>
        Public Shared Function CreateNewSale(ByVal saleType As SaleType, ByVal discountType As SaleDiscountType, ByVal allowSaleBelowCost As Boolean, ByVal amount As Decimal, ByVal startDate As DateTime, ByVal endDate As DateTime) As Sale
            Dim s As New Sale
            s.SaleType = saleType
            s.DiscountType = discountType
            s.AllowSaleBelowCost = allowSaleBelowCost
            s.Amount = amount
            s.StartDate = startDate
            s.EndDate = endDate
            ' Nothing is returned when the save fails.
            If CreateNew(s) = True Then
                Return s
            End If
            Return Nothing
        End Function
        
        
        ''' <summary>
        ''' Stores a new sale in the data store. The object is passed by reference and will be populated with
        ''' a valid ID upon completion.
        ''' </summary>
        ''' <param name="s"></param>
        ''' <returns>True if the sale was saved.</returns>
        ''' <remarks></remarks>
        Public Shared Function CreateNew(ByRef s As Sale) As Boolean
            Dim b As Boolean = False
            b = s.Save()
            Return b
        End Function

        ''' <summary>
        ''' Updates an existing sale in the data store.
        ''' </summary>
        ''' <param name="s"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function Update(ByRef s As Sale) As Boolean
            Return s.Update()
        End Function

        Public Shared Function DeleteSale(ByVal saleID As Integer) As Boolean
            Dim s As New Sale
            Return s.Delete(saleID)
        End Function

        Public Shared Function AddProductToSale(ByVal productID As String, ByVal saleID As Integer) As Boolean
            Dim success As Boolean = False
            Dim df As New DataLayer.DataFunctions(WebAppSettings.ConnectionString)
            success = df.SaleXProduct_Add(productID, saleID)
            df.Dispose()
            df = Nothing
            Return success
        End Function

        Public Shared Function AddProductsToSale(ByVal productID() As String, ByVal saleID As Integer) As Boolean
            Dim success As Boolean = True
            Dim i As Integer
            ' The loop stops at the first failure, and products added before it stay attached.
            ' An empty array returns True.
            For i = 0 To productID.Length - 1
                If AddProductToSale(productID(i), saleID) = False Then
                    Return False
                End If
            Next
            Return success
        End Function

        Public Shared Function RemoveProductFromSale(ByVal productID As String, ByVal saleID As Integer) As Boolean
            Dim success As Boolean = False
            Dim df As New DataLayer.DataFunctions(WebAppSettings.ConnectionString)
            success = df.SaleXProduct_Remove(productID, saleID)
            df.Dispose()
            df = Nothing
            Return success
        End Function

        Public Shared Function RemoveProductsFromSale(ByVal productID() As String, ByVal saleID As Integer) As Boolean
            Dim success As Boolean = True
            Dim i As Integer
            ' The loop stops at the first failure, and products removed before it stay
            ' removed. An empty array returns True.
            For i = 0 To productID.Length - 1
                If RemoveProductFromSale(productID(i), saleID) = False Then
                    Return False
                End If 
            Next
            Return success
        End Function

        Public Shared Function AddCategoryToSale(ByVal categoryID As Integer, ByVal saleID As Integer) As Boolean
            Dim success As Boolean = False
            Dim df As New DataLayer.DataFunctions(WebAppSettings.ConnectionString)
            success = df.SaleXCategory_Add(categoryID, saleID)
            df.Dispose()
            df = Nothing
            Return success
        End Function

        Public Shared Function AddCategoriesToSale(ByVal categoryID() As Integer, ByVal saleID As Integer) As Boolean
            Dim success As Boolean = True
            Dim i As Integer
            ' The loop stops at the first failure, and categories added before it stay
            ' attached. An empty array returns True.
            For i = 0 To categoryID.Length - 1
                If AddCategoryToSale(categoryID(i), saleID) = False Then
                    Return False
                End If
            Next
            Return success
        End Function

        Public Shared Function RemoveCategoryFromSale(ByVal categoryID As Integer, ByVal saleID As Integer) As Boolean
            Dim success As Boolean = False
            Dim df As New DataLayer.DataFunctions(WebAppSettings.ConnectionString)
            success = df.SaleXCategory_Remove(categoryID, saleID)
            df.Dispose()
            df = Nothing
            Return success
        End Function

        Public Shared Function RemoveCategoriesFromSale(ByVal categoryID() As Integer, ByVal saleID As Integer) As Boolean
            Dim success As Boolean = True
            Dim i As Integer
            ' The loop stops at the first failure, and categories removed before it stay
            ' removed. An empty array returns True.
            For i = 0 To categoryID.Length - 1
                If RemoveCategoryFromSale(categoryID(i), saleID) = False Then
                    Return False
                End If
            Next
            Return success
        End Function


    End Class
#End Region

#Region " Discounts "

    ''' <summary>
    ''' Provides access to methods for interacting with both single and seasoned discounts for the store.  As with sales,
    ''' discounts can be defined to work on an entire category, a specific category or individual product.
    ''' </summary>
    ''' <remarks></remarks>
    Public NotInheritable Class Discounts

        Private Sub New()
        End Sub
        ''' <summary>
        ''' Returns the Discount object whose coupon code matches the code passed as a parameter and is current. Returns an
        ''' empty Discount object if the coupon is not found or is not current.
        ''' </summary>
        ''' <param name="couponCode">String value representing, presumably, a valid coupon code.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetDiscountForCoupon(ByVal couponCode As String) As Discount
            ' An empty Discount, not Nothing, is returned when nothing matches, so callers
            ' test its fields rather than the reference.
            Dim d As Discount = New Discount
            Dim discounts() As Discount = ListDiscounts()
            Dim i As Integer
            For i = 0 To discounts.Length - 1
                ' The input is trimmed and upper-cased, but the stored code is compared as it
                ' is, so a match needs the stored code in that form. Only a discount whose
                ' StartDate to EndDate range includes now can match, and the first such
                ' discount wins. A Nothing couponCode throws at Trim.
                If discounts(i).CouponCode = couponCode.Trim.ToUpper AndAlso (discounts(i).EndDate >= DateTime.Now And discounts(i).StartDate <= DateTime.Now) Then
                    d = discounts(i)
                    Exit For
                End If
            Next

            Return d
        End Function
        ''' <summary>
        ''' Loads a discount object from the data store by the specified ID.
        ''' </summary>
        ''' <param name="id">Integer representing the ID of the object to load.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetByID(ByVal id As Integer) As Discount
            Dim d As New Discount
            Dim dt As New DataTable
            Dim df As New DataLayer.DataFunctions(WebAppSettings.ConnectionString)
            dt = df.Discount_Load(id)
            df.Dispose()
            df = Nothing
            ' An ID that is not found returns an empty Discount, not Nothing.
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                With dt.Rows(0)
                    d.ID = CInt(.Item("ID"))
                    d.Amount = CType(.Item("Amount"), Decimal)
                    d.AmountType = CType(.Item("AmountType"), DiscountAmountType)
                    d.ApplyTo = CType(.Item("ApplyTo"), DiscountType)
                    d.CouponCode = CType(.Item("CouponCode"), String)
                    d.EndDateUTC = CType(.Item("EndDate"), Date)
                    ' These flags are stored as numbers, and only 1 reads as True.
                    If .Item("ExclusiveOffer") = 1 Then
                        d.ExclusiveOffer = True
                    Else
                        d.ExclusiveOffer = False
                    End If
                    d.MaxUsesPerCustomer = CType(.Item("MaxUsesPerCustomer"), Integer)
                    d.QualifyQty = CType(.Item("QualifyQty"), Integer)
                    d.QualifyTotal = CType(.Item("QualifyTotal"), Decimal)
                    If .Item("RequiresCoupon") = 1 Then
                        d.RequiresCoupon = True
                    Else
                        d.RequiresCoupon = False
                    End If
                    d.StartDateUTC = CType(.Item("StartDate"), Date)
                    ' A null ShipMethodID leaves the property unset.
                    If Not .IsNull("ShipMethodID") Then d.ShipMethodID = CType(.Item("ShipMethodID"), Integer)
                End With
            End If
            dt = Nothing

            Return d
        End Function
        ''' <summary>
        ''' Returns an array containing all discounts.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function ListDiscounts() As Discount()
            Dim dt As DataTable = ToDataTable()
            Return ConvertDataTableToArray(dt)
        End Function

        ''' <summary>
        ''' Return all discounts as a datatable.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function ToDataTable() As DataTable

            Dim dt As New DataTable
            Dim df As New DataLayer.DataFunctions(WebAppSettings.ConnectionString)
            dt = df.Discount_GetAll()
            df.Dispose()
            df = Nothing
            Return dt

        End Function

        Private Shared Function ConvertDataTableToArray(ByRef dt As DataTable) As Discount()
            ' This returns Nothing when the table is Nothing and an empty array when the table
            ' has no rows. The order and shipping callers check for Nothing.
            If Not dt Is Nothing Then
                Dim returnVal(dt.Rows.Count - 1) As Discount
                Dim i As Integer
                For i = 0 To dt.Rows.Count - 1
                    returnVal(i) = New Discount
                    returnVal(i).ID = CType(dt.Rows(i).Item("ID"), Integer)
                    returnVal(i).Amount = CType(dt.Rows(i).Item("Amount"), Decimal)
                    returnVal(i).AmountType = CType(dt.Rows(i).Item("AmountType"), DiscountAmountType)
                    returnVal(i).ApplyTo = CType(dt.Rows(i).Item("ApplyTo"), DiscountType)
                    returnVal(i).CouponCode = CType(dt.Rows(i).Item("CouponCode"), String)
                    returnVal(i).EndDateUTC = CType(dt.Rows(i).Item("EndDate"), Date)
                    If dt.Rows(i).Item("ExclusiveOffer") = 1 Then
                        returnVal(i).ExclusiveOffer = True
                    Else
                        returnVal(i).ExclusiveOffer = False
                    End If
                    returnVal(i).MaxUsesPerCustomer = CType(dt.Rows(i).Item("MaxUsesPerCustomer"), Integer)
                    returnVal(i).QualifyQty = CType(dt.Rows(i).Item("QualifyQty"), Integer)
                    returnVal(i).QualifyTotal = CType(dt.Rows(i).Item("QualifyTotal"), Decimal)
                    If dt.Rows(i).Item("RequiresCoupon") = 1 Then
                        returnVal(i).RequiresCoupon = True
                    Else
                        returnVal(i).RequiresCoupon = False
                    End If
                    If dt.Rows(i).IsNull("ShipMethodID") = False Then returnVal(i).ShipMethodID = CType(dt.Rows(i).Item("ShipMethodID"), Integer)
                    returnVal(i).StartDateUTC = CType(dt.Rows(i).Item("StartDate"), Date)
                Next
                Return returnVal
            End If
        End Function

        Public Shared Function CreateNew(ByRef d As Discount) As Boolean
            Dim success As Boolean = False
            Dim df As New DataLayer.DataFunctions(WebAppSettings.ConnectionString)
            Dim newID As Integer = 0
            Try
                ' Any exception from the save is reported as False. d.ID is set only when the
                ' store returns a positive ID, so a failed call leaves it unchanged.
                newID = df.Discount_Save(d.StartDateUTC, d.EndDateUTC, CInt(d.ApplyTo), CInt(d.AmountType), d.Amount, d.QualifyQty, d.QualifyTotal, d.RequiresCoupon, d.CouponCode, d.MaxUsesPerCustomer, d.ExclusiveOffer, d.ShipMethodID)
                If newID > 0 Then
                    d.ID = newID
                    success = True
                End If

            Catch ex As Exception

            End Try
            df.Dispose()
            df = Nothing
            Return success
        End Function

        Public Shared Function Update(ByRef d As Discount) As Boolean
            Dim success As Boolean = False
            Dim df As New DataLayer.DataFunctions(WebAppSettings.ConnectionString)
            success = df.Discount_Update(d.ID, d.StartDateUTC, d.EndDateUTC, CInt(d.ApplyTo), CInt(d.AmountType), d.Amount, d.QualifyQty, d.QualifyTotal, d.RequiresCoupon, d.CouponCode, d.MaxUsesPerCustomer, d.ExclusiveOffer, d.ShipMethodID)
            df.Dispose()
            df = Nothing
            Return success
        End Function
        ''' <summary>
        ''' Deletes a discount with the specified ID.
        ''' </summary>
        ''' <param name="discountID"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function Delete(ByVal discountID As Integer) As Boolean
            Dim success As Boolean = False
            Dim df As New DataLayer.DataFunctions(WebAppSettings.ConnectionString)
            success = df.Discount_Delete(discountID)
            df.Dispose()
            df = Nothing
            Return success
        End Function

        Public Shared Function GetProductsForDiscount(ByVal discountID As Integer) As DataTable
            Dim dt As New DataTable
            Dim df As New DataLayer.DataFunctions(WebAppSettings.ConnectionString)
            dt = df.Discount_GetProducts(discountID)
            df.Dispose()
            df = Nothing
            Return dt
        End Function

        Public Shared Function AddProductToDiscount(ByVal productID As String, ByVal discountID As Integer) As Boolean
            Dim success As Boolean = False
            Dim df As New DataLayer.DataFunctions(WebAppSettings.ConnectionString)
            ' The data layer takes the discount ID first, the reverse of this method's
            ' parameter order.
            success = df.Discount_AddProduct(discountID, productID)
            df.Dispose()
            df = Nothing
            Return success
        End Function

        Public Shared Function RemoveProductFromDiscount(ByVal productID As String, ByVal discountID As Integer) As Boolean
            Dim success As Boolean = False
            Dim df As New DataLayer.DataFunctions(WebAppSettings.ConnectionString)
            ' The data layer takes the discount ID first, the reverse of this method's
            ' parameter order.
            success = df.Discount_DelProduct(discountID, productID)
            df.Dispose()
            df = Nothing
            Return success
        End Function

        Public Shared Function GetUseageCountForCoupon(ByVal couponCode As String, ByVal userID As Integer) As Integer
            Dim count As Integer = 0
            Dim df As New DataLayer.DataFunctions(WebAppSettings.ConnectionString)
            count = df.Discount_GetCouponUseageCount(couponCode, userID)
            df.Dispose()
            df = Nothing
            Return count
        End Function


        ' private function to calculate discounts for shipping methods
        Private Shared Function ApplyDiscountToShipping(ByVal BaseShipCost As Decimal, ByRef o As Order, ByRef d As Discount, ByVal shipMethodID As Integer) As Decimal
            ' This starts at zero. An order or discount that is Nothing, or a discount that
            ' does not qualify, contributes nothing to the sum.
            Dim returnVal As Decimal
            Dim success As Boolean = True
            If Not o Is Nothing And Not d Is Nothing Then

                ' For shipping ONLY discounts:
                Dim qualifies As Boolean = True

                ' Make sure the discount applies to shiphandling.
                If d.ApplyTo <> DiscountType.ShippingMethod Then
                    qualifies = False
                End If

                ' Make sure the discount is current relative to the times.
                If d.StartDate > Date.Now Then
                    qualifies = False
                End If
                If qualifies AndAlso d.EndDate < Date.Now Then
                    qualifies = False
                End If

                ' Make sure it's for the right SHIPPING method if chosen.
                If qualifies AndAlso d.ShipMethodID <> 0 AndAlso d.ShipMethodID <> shipMethodID Then
                    qualifies = False
                End If

                ' If a coupon is required, make sure the order has the correct coupon
                ' attached.
                If qualifies AndAlso d.RequiresCoupon Then
                    If o.Coupons Is Nothing Then
                        qualifies = False
                    Else
                        Dim couponOK As Boolean = False
                        Dim i As Integer
                        For i = 0 To o.Coupons.Length - 1
                            If o.Coupons(i) = d.CouponCode Then
                                couponOK = True
                                Exit For
                            End If
                        Next
                        If couponOK = False Then
                            qualifies = False
                        Else
                            ' make sure the coupon has not exceeded it's uses for this customer.
                            Dim uses As Integer = DiscountingServices.Discounts.GetUseageCountForCoupon(d.CouponCode, o.UserID)
                            ' A limit of 2 rejects a customer with two recorded uses, and a
                            ' limit of 0 always rejects.
                            If uses >= d.MaxUsesPerCustomer Then
                                qualifies = False
                            End If
                        End If
                    End If
                End If

                ' make sure the discount is within threshold set with that discount.
                ' basically, qualifyqty, qualifytotal specify a minimum # of units/price to reach before applying the discount.
                If qualifies Then
                    o.CalculateSubTotal()
                    Dim qty As Integer = 0
                    Dim a As Integer
                    For a = 0 To o.Items.Length - 1
                        qty += o.Items(a).Qty
                    Next
                    ' Units are summed over all lines. The subtotal test runs only when the
                    ' quantity test passes.
                    If qty < d.QualifyQty Then
                        qualifies = False
                    ElseIf o.SubTotal < d.QualifyTotal Then
                        qualifies = False
                    End If
                End If

                ' Calculate the shipping discount amount.
                If qualifies Then
                    If d.AmountType = DiscountAmountType.DollarAmount Then
                        returnVal += d.Amount
                    Else
                        ' Percentages are whole numbers: an amount of 25 on a base of 20 gives
                        ' 5.
                        returnVal += BaseShipCost * (d.Amount / 100)
                    End If
                    ' don't let the discount amount be more than the original ship amount cost
                    If returnVal > BaseShipCost Then
                        returnVal = BaseShipCost
                    End If
                End If

            End If

            Return returnVal
        End Function

        ' this function should be called before the subsequent shipping base charges is calculated
        ' this function will calulcate all discounts for shipping methods and apply them to the order sdcount total
        ' the total discount for each qualifying shipping discount is subtracted from the base then returned
        Public Shared Function CalculateDiscountsForShipping(ByVal baseShipCost As Decimal, ByRef o As Order, ByVal shipMethodID As Integer) As Decimal
            ' start off with zero discount amount for shipping ever
            Dim shipDiscAmt As Decimal = 0D
            ' The result is the base cost less the summed shipping discounts, floored at zero.
            Dim returnVal As Decimal = 0D
            Dim discounts() As Discount = ListDiscounts()
            Dim i As Integer

            If Not discounts Is Nothing Then
                ' Step 3: Loop through shipping method totals discounts and accumulate the amounts, making sure the
                ' order qualifies for the discount threshold and adding that to the total.
                For i = 0 To discounts.Length - 1
                    ' apply shipping method discounts
                    shipDiscAmt += ApplyDiscountToShipping(baseShipCost, o, discounts(i), shipMethodID)
                Next
                ' ShippingDiscountsTotal stores the raw sum of the per-discount amounts, which
                ' can exceed baseShipCost. Only the returned cost is floored at zero. With a
                ' base of 10 and discounts of 6 and 7, the total is 13 and the cost returned
                ' is 0.
                o.ShippingDiscountsTotal = shipDiscAmt
                returnVal = baseShipCost - shipDiscAmt

                ' don't let the amount be negative 
                If returnVal < 0D Then
                    returnVal = 0D
                End If

            End If

            Return returnVal
        End Function

        ' individual discount calculation function, applies to both all and unique to product discounts
        Friend Shared Function ApplyDiscountToOrder(ByRef o As Order, ByRef d As Discount) As Boolean
            Dim success As Boolean = True

            If Not o Is Nothing And Not d Is Nothing Then
                ' Shipping-method discounts are rejected here and accepted only by
                ' ApplyDiscountToShipping. The two paths split discounts by ApplyTo, so no
                ' discount counts against both the order and the shipping.
                Dim qualifies As Boolean = True

                ' Make sure the discount is current relative to the times.
                If d.StartDate > Date.Now Then qualifies = False
                If qualifies AndAlso d.EndDate < Date.Now Then qualifies = False

                ' Make sure it's NOT a shipping discount            
                If qualifies AndAlso d.ApplyTo = DiscountType.ShippingMethod Then qualifies = False

                ' If a coupon is required, make sure the order has the correct coupon
                ' attached.
                If qualifies AndAlso d.RequiresCoupon Then
                    If o.Coupons Is Nothing Then
                        qualifies = False
                    Else
                        Dim couponOK As Boolean = False
                        Dim i As Integer
                        For i = 0 To o.Coupons.Length - 1
                            ' Coupon codes match only by exact, case-sensitive string equality
                            ' with d.CouponCode.
                            If o.Coupons(i) = d.CouponCode Then
                                couponOK = True
                                Exit For
                            End If
                        Next
                        If couponOK = False Then
                            qualifies = False
                        Else
                            ' make sure the coupon has not exceeded it's uses for this customer.
                            Dim uses As Integer = DiscountingServices.Discounts.GetUseageCountForCoupon(d.CouponCode, o.UserID)
                            ' A limit of 2 rejects a customer who has already used the coupon
                            ' twice. A MaxUsesPerCustomer of 0 means a coupon-required
                            ' discount never applies. The count is read from the database each
                            ' time a discount is checked.
                            If uses >= d.MaxUsesPerCustomer Then
                                qualifies = False
                            End If
                        End If
                    End If
                End If

                ' make sure the discount is within threshold set with that discount.
                ' basically, qualifyqty, qualifytotal specify a minimum # of units/price to reach before applying the discount.
                If qualifies Then
                    o.CalculateSubTotal()
                    Dim qty As Integer = 0
                    Dim a As Integer
                    ' QualifyQty is checked against the total units across all lines, and
                    ' QualifyTotal against the SubTotal just recomputed. Both thresholds must
                    ' be met.
                    For a = 0 To o.Items.Length - 1
                        qty += o.Items(a).Qty
                    Next
                    If qty < d.QualifyQty Then
                        qualifies = False
                    ElseIf o.SubTotal < d.QualifyTotal Then
                        qualifies = False
                    End If
                End If

                ' Apply the discount to the items or the order total.
                If qualifies Then
                    ' Product discounts change item prices only. Every other non-shipping type
                    ' goes into OrderDiscountsTotal.
                    If d.ApplyTo = DiscountType.Product Then

                        Dim products As DataTable = GetProductsForDiscount(d.ID)

                        ' apply the discount to the line item
                        If Not products Is Nothing Then

                            ' Loop through all the products in the order and find those products that reqire the discount
                            ' applied
                            Dim prod As Integer
                            Dim item As Integer
                            For prod = 0 To products.Rows.Count - 1
                                For item = 0 To o.Items.Length - 1
                                    ' if the item has the same product id
                                    If o.Items(item).ProductID.Trim.ToUpper = products.Rows(prod).Item("ID") Then
                                        ' apply the discount to the adjusted site price
                                        If d.AmountType = DiscountAmountType.DollarAmount Then
                                            o.Items(item).AdjustedSitePrice -= d.Amount
                                        Else
                                            ' Product discounts compound. A 10 percent discount
                                            ' on 50 leaves 45, and a second 10 percent discount
                                            ' on the same product then leaves 40.5. A dollar
                                            ' amount comes off the unit price, not the line.
                                            o.Items(item).AdjustedSitePrice -= (o.Items(item).AdjustedSitePrice * (d.Amount / 100))
                                        End If
                                        ' this mimics the checkout logic, ensures discount doesn't take site price below zero
                                        If o.Items(item).AdjustedSitePrice < 0D Then
                                            o.Items(item).AdjustedSitePrice = 0D
                                        End If
                                    End If
                                Next
                            Next

                        End If

                    Else
                        ' apply discount to order subtotal
                        ' if discount amt is a dollar amout
                        If d.AmountType = DiscountAmountType.DollarAmount Then
                            o.OrderDiscountsTotal += d.Amount
                        Else
                            ' otherwise amt is a percentage so need to find percentage of subtotal value (which is pre-tax pre-shipping)
                            o.OrderDiscountsTotal += o.SubTotal * (d.Amount / 100)
                        End If
                        ' The order discount accumulates over every qualifying discount and is
                        ' capped at the SubTotal just recomputed. A 30 dollar discount on a 20
                        ' dollar subtotal records 20.
                        If o.OrderDiscountsTotal > o.SubTotal Then
                            o.OrderDiscountsTotal = o.SubTotal
                        End If

                    End If

                End If
            End If

            ' No path sets success to False, so this always returns True, even when the
            ' discount did not qualify.
            Return success
        End Function

    End Class
#End Region

End Class
