Imports System.Web
Imports TorriTra.IXNOTRO.Core
Imports TorriTra.IXNOTRO.Core.Catalog
Imports TorriTra.IXNOTRO.Core.Discounting
Imports TorriTra.IXNOTRO.Core.Orders
Imports TorriTra.IXNOTRO.Core.Pipelines

Public Class DiscountTests

    ''' <summary>
    ''' Creates and saves a product whose site and list prices are both the given price, so the
    ''' pricing pipelines start from a known value.
    ''' </summary>
    Private Shared Function NewProduct(ByVal price As Decimal) As Product
        Dim p As New Product
        ' The ID is "D" plus 12 uppercase hex characters from a new GUID, so each call saves a
        ' distinct product and repeated runs don't collide with rows already in the catalog.
        p.ID = "D" & Guid.NewGuid.ToString("N").Substring(0, 12).ToUpper
        p.ProductName = "Discount test " & p.ID
        p.SitePrice = price
        p.ListPrice = price
        CatalogServices.Products.CreateNewProduct(p)
        Return p
    End Function

    ' A current discount that needs the given coupon, used at most once per customer.
    Private Shared Function NewDiscount(ByVal coupon As String, ByVal applyTo As DiscountType, ByVal amountType As DiscountAmountType, ByVal amount As Decimal) As Discount
        Dim d As New Discount
        ' The window runs from a day before to a day after the current UTC time, so the discount
        ' is active while the test runs.
        d.StartDateUTC = Date.UtcNow.AddDays(-1)
        d.EndDateUTC = Date.UtcNow.AddDays(1)
        d.ApplyTo = applyTo
        d.AmountType = amountType
        d.Amount = amount
        d.RequiresCoupon = True
        d.CouponCode = coupon
        d.MaxUsesPerCustomer = 1
        ' Asserting inside the helper makes a failed insert fail the test where the discount is
        ' created, not later at a confusing price check.
        Assert.True(DiscountingServices.Discounts.CreateNew(d))
        Return d
    End Function

    <Fact>
    Public Sub CartAppliesVolumeTiersThenProductAndOrderDiscountsForACoupon()
        ' Each run uses a new coupon, so the per-customer use count starts at zero and earlier
        ' runs can't affect it.
        Dim coupon As String = "C" & Guid.NewGuid.ToString("N").Substring(0, 10).ToUpper
        Dim p As Product = NewProduct(10D)
        ' Adds a volume tier to the product with values 2 and 8; the cart without a coupon expects
        ' the item at 8 instead of its site price of 10.
        Assert.True(CatalogServices.ProductVolumeDiscounts.CreateNew(p.ID, 2, 8D))
        Dim onProduct As Discount = NewDiscount(coupon, DiscountType.Product, DiscountAmountType.Percentage, 10D)
        Dim onOrder As Discount = NewDiscount(coupon, DiscountType.Order, DiscountAmountType.DollarAmount, 3D)
        Dim onShipping As Discount = NewDiscount(coupon, DiscountType.ShippingMethod, DiscountAmountType.Percentage, 50D)
        Try
            ' Only the product-level discount is tied to this product; the order and shipping
            ' discounts need only the coupon.
            Assert.True(DiscountingServices.Discounts.AddProductToDiscount(p.ID, onProduct.ID))
            Using New WebRequestScope()
                PaymentTests.Settings(True)
                Dim plain As Order = PaymentTests.NewOrder(Nothing, p.ID)
                CartPipeline.Run(plain)
                ' Without a coupon only the volume tier applies: the price is 8, there is no order
                ' discount, and a shipping charge of 10 stays 10.
                Assert.Equal(8D, plain.Items(0).AdjustedSitePrice)
                Assert.Equal(0D, plain.OrderDiscountsTotal)
                Assert.Equal(10D, DiscountingServices.Discounts.CalculateDiscountsForShipping(10D, plain, 0))

                Dim o As Order = PaymentTests.NewOrder(Nothing, p.ID)
                ' A random customer ID keeps this order's coupon use count separate from any other
                ' customer's; MaxUsesPerCustomer is 1.
                o.UserID = New Random().Next(100000, 999999999)
                Assert.True(OrderServices.AddCouponToOrder(coupon, o.ID))
                ' The order is reloaded so it carries the coupon that AddCouponToOrder saved,
                ' before the pipeline runs.
                o = OrderServices.GetExistingOrder(o.ID)
                CartPipeline.Run(o)
                ' The 10 percent product discount applies after the volume tier: 8 × 0.9 = 7.2. If
                ' it were taken from the site price instead, the result would be 9.
                Assert.Equal(7.2D, o.Items(0).AdjustedSitePrice)
                Assert.Equal(3D, o.OrderDiscountsTotal)
                ' The 50 percent shipping discount turns 10 into 5, and the cart pipeline stores
                ' that same 5 as the order's shipping discount total.
                Assert.Equal(5D, DiscountingServices.Discounts.CalculateDiscountsForShipping(10D, o, 0))
                Assert.Equal(5D, o.ShippingDiscountsTotal)

                ' Once the customer has placed an order with it, the coupon is used up.
                Assert.Equal(0, DiscountingServices.Discounts.GetUseageCountForCoupon(coupon, o.UserID))
                ' Saving the order with the InProcess status counts as a use. Before that the
                ' count is 0, and after it the count is 1.
                o.StatusCode = OrderStatusCode.InProcess
                Assert.True(OrderServices.SaveOrder(o))
                Assert.Equal(1, DiscountingServices.Discounts.GetUseageCountForCoupon(coupon, o.UserID))
                ' With the single allowed use spent, the coupon no longer applies, so the price
                ' falls back to the tier price of 8 and the order discount to 0.
                CartPipeline.Run(o)
                Assert.Equal(8D, o.Items(0).AdjustedSitePrice)
                Assert.Equal(0D, o.OrderDiscountsTotal)
            End Using
        Finally
            ' Deleting in Finally removes the three discounts even when an assertion fails partway
            ' through.
            DiscountingServices.Discounts.Delete(onProduct.ID)
            DiscountingServices.Discounts.Delete(onOrder.ID)
            DiscountingServices.Discounts.Delete(onShipping.ID)
        End Try
    End Sub

    <Fact>
    Public Sub DiscountsAreFoundByCouponUpdatedAndDeleted()
        Dim coupon As String = "C" & Guid.NewGuid.ToString("N").Substring(0, 10).ToUpper
        Dim d As Discount = NewDiscount(coupon, DiscountType.Order, DiscountAmountType.Percentage, 5D)
        Dim p As Product = NewProduct(10D)
        ' The lookup is given the coupon with a leading space and in lowercase, and it still finds
        ' the discount, so the match ignores surrounding spaces and case.
        Assert.Equal(d.ID, DiscountingServices.Discounts.GetDiscountForCoupon(" " & coupon.ToLower).ID)
        d.Amount = 7.5D
        d.QualifyTotal = 100D
        ' Update must save the changed amount and qualifying total while keeping RequiresCoupon,
        ' which the reload checks.
        Assert.True(DiscountingServices.Discounts.Update(d))
        Dim loaded As Discount = DiscountingServices.Discounts.GetByID(d.ID)
        Assert.Equal(7.5D, loaded.Amount)
        Assert.Equal(100D, loaded.QualifyTotal)
        Assert.True(loaded.RequiresCoupon)
        Assert.True(DiscountingServices.Discounts.AddProductToDiscount(p.ID, d.ID))
        ' GetProductsForDiscount returns a table with one row per linked product; removing the
        ' link leaves it empty.
        Assert.Equal(p.ID, DiscountingServices.Discounts.GetProductsForDiscount(d.ID).Rows(0)("ID"))
        Assert.True(DiscountingServices.Discounts.RemoveProductFromDiscount(p.ID, d.ID))
        Assert.Equal(0, DiscountingServices.Discounts.GetProductsForDiscount(d.ID).Rows.Count)
        Assert.True(DiscountingServices.Discounts.Delete(d.ID))
        ' After deletion the coupon lookup returns a discount whose ID is different, not Nothing,
        ' so the check compares IDs.
        Assert.NotEqual(d.ID, DiscountingServices.Discounts.GetDiscountForCoupon(coupon).ID)
        ' Deleting an ID that no longer exists returns False.
        Assert.False(DiscountingServices.Discounts.Delete(d.ID))
    End Sub

    <Fact>
    Public Sub SalesPriceProductsAndCategoriesForAVisitor()
        ' Each product is priced to exercise one case: a category sale, a product sale, a product
        ' removed from a sale, and a product in no sale.
        Dim inCategory As Product = NewProduct(40D)
        Dim listed As Product = NewProduct(20D)
        Dim other As Product = NewProduct(20D)
        Dim belowCost As Product = NewProduct(5D)
        belowCost.SiteCost = 8D
        Dim c As Category = CatalogServices.Categories.CreateNewCategory("Sale test " & Guid.NewGuid.ToString("N"), 0)
        Assert.True(CatalogServices.Products.AddCategoryToProduct(inCategory.ID, CStr(c.ID)))
        ' Both sales are active from yesterday to tomorrow in UTC. The category sale takes 10
        ' percent off the site price, and the product sale takes 5 off it.
        Dim byCategory As Sale = DiscountingServices.Sales.CreateNewSale(SaleType.Categories, SaleDiscountType.PercentageOffSitePrice, False, 10D, Date.UtcNow.AddDays(-1), Date.UtcNow.AddDays(1))
        Dim byProduct As Sale = DiscountingServices.Sales.CreateNewSale(SaleType.Products, SaleDiscountType.DollarOffSitePrice, False, 5D, Date.UtcNow.AddDays(-1), Date.UtcNow.AddDays(1))
        Try
            Assert.True(DiscountingServices.Sales.AddCategoryToSale(c.ID, byCategory.ID))
            Assert.True(DiscountingServices.Sales.AddProductsToSale(New String() {listed.ID, other.ID}, byProduct.ID))
            ' Removing "other" right after adding it checks that removal leaves the remaining
            ' product ("listed") in the sale.
            Assert.True(DiscountingServices.Sales.RemoveProductFromSale(other.ID, byProduct.ID))
            Using New WebRequestScope()
                ProductPricingPipeline.Run(inCategory)
                ProductPricingPipeline.Run(listed)
                ProductPricingPipeline.Run(other)
                ProductPricingPipeline.Run(belowCost)
            End Using
            ' Worked prices: 40 − 10% = 36 for the category product, 20 − 5 = 15 for the listed
            ' product, and 20 for the product removed from the sale.
            Assert.Equal(36D, inCategory.SitePrice)
            Assert.Equal(15D, listed.SitePrice)
            Assert.Equal(20D, other.SitePrice)
            ' A product no sale takes keeps its price, even below cost.
            Assert.Equal(5D, belowCost.SitePrice)

            ' Ending the sale yesterday, in local time, makes it inactive while its product list
            ' stays saved.
            byProduct.EndDate = Date.Now.AddDays(-1)
            Assert.True(DiscountingServices.Sales.Update(byProduct))
            ' Sales are read back through ListSales to prove that Update kept the one remaining
            ' product and saved the new end date.
            Dim reloaded As Sale = Array.Find(DiscountingServices.Sales.ListSales(), Function(s) s.ID = byProduct.ID)
            Assert.Equal(1, reloaded.Products.Length)
            Assert.True(reloaded.EndDate < Date.Now)
            ' The earlier pipeline run changed this object's price to 15, so it is reset to 20
            ' before being priced again against the expired sale.
            listed.SitePrice = 20D
            Using New WebRequestScope()
                ProductPricingPipeline.Run(listed)
            End Using
            Assert.Equal(20D, listed.SitePrice)
        Finally
            Assert.True(DiscountingServices.Sales.DeleteSale(byCategory.ID))
            Assert.True(DiscountingServices.Sales.DeleteSale(byProduct.ID))
        End Try
        ' Once DeleteSale returns True, the sale no longer appears in ListSales.
        Assert.Null(Array.Find(DiscountingServices.Sales.ListSales(), Function(s) s.ID = byProduct.ID))
    End Sub

    <Fact>
    Public Sub PricingLevelOfASignedInUserPricesProducts()
        ' The test expects exactly 10 pricing levels. The array is zero-based, so index 2 holds
        ' the level that a user's PricingLevel value of 3 selects.
        Dim levels As PricingLevel() = DiscountingServices.PricingLevels.GetAll()
        Assert.Equal(10, levels.Length)
        ' The original level is kept so that the Finally block can restore this shared setting for
        ' other tests.
        Dim kept As PricingLevel = levels(2)
        Dim level3 As New PricingLevel
        level3.PricingType = SaleDiscountType.PercentageOffSitePrice
        level3.Amount = 20D
        levels(2) = level3
        ' The whole array is saved at once, so the other nine levels are written back unchanged.
        Assert.True(DiscountingServices.PricingLevels.Update(levels))
        Try
            Assert.Equal(20D, DiscountingServices.PricingLevels.GetAll()(2).Amount)
            Dim name As String = "level" & Guid.NewGuid.ToString("N")
            Dim u As Membership.UserAccount = MembershipServices.CreateUser(name, "pw")
            u.PricingLevel = 3
            MembershipServices.UpdateUser(u)
            Dim p As Product = NewProduct(40D)
            Using New WebRequestScope()
                ' The pipeline finds the signed-in user through the session key
                ' "AuthenticatedUser", which exists only inside the WebRequestScope.
                HttpContext.Current.Session("AuthenticatedUser") = u
                ProductPricingPipeline.Run(p)
            End Using
            ' Level 3 takes 20 percent off the site price: 40 × 0.8 = 32.
            Assert.Equal(32D, p.SitePrice)
        Finally
            levels(2) = kept
            DiscountingServices.PricingLevels.Update(levels)
        End Try
    End Sub

End Class
