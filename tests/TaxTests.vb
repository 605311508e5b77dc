Imports System.Web
Imports TorriTra.IXNOTRO.Core
Imports TorriTra.IXNOTRO.Core.Orders
Imports TorriTra.IXNOTRO.Core.Taxes

Public Class TaxTests

    Private Shared Function NewTax(ByVal postalCode As String, ByVal rate As Double) As Tax
        Dim t As New Tax
        t.CountryCode = "US"
        t.PostalCode = postalCode
        t.Rate = rate
        Assert.True(t.Save())
        Return t
    End Function

    <Fact>
    Public Sub OrderTaxIsChargedAtTheDestinationAndTheBillingAddress()
        ' Ten hex characters from a fresh GUID make a postal code no other tax row should match,
        ' so only this test's two rates can apply.
        Dim billingZip As String = Guid.NewGuid.ToString("N").Substring(0, 10)
        Dim destZip As String = Guid.NewGuid.ToString("N").Substring(0, 10)
        ' The two rates differ, 5 against 10, so the total shows which address each charge was
        ' taxed at.
        Dim atBilling As Tax = NewTax(billingZip, 5)
        Dim atDestination As Tax = NewTax(destZip, 10)
        Try
            Using New WebRequestScope()
                PaymentTests.Settings(True)
                ' All three switches are on, so the item, the gift wrap and the shipping cost each
                ' add tax.
                For Each name As String In New String() {"ChargeTaxOnNonShippingItems", "ChargeTaxOnGiftWrap", "ChargeTaxOnShipping"}
                    HttpContext.Current.Application(name) = "1"
                Next
                HttpContext.Current.Application("GiftWrapCharge") = "2"
                Dim o As Order = PaymentTests.NewOrder(Nothing)
                Dim pkg As New Shipping.Package
                pkg.DestinationAddress.CountryCode = "US"
                pkg.DestinationAddress.PostalCode = destZip
                pkg.ShippingCost = 10D
                ' The package carries the destination postal code; tying the shipped item to it
                ' through PackageID is what puts that item, its wrap and the shipping at the 10
                ' percent rate.
                Assert.True(ShippingServices.Packages.AddPackageToOrder(o.ID, pkg))
                Dim shipped As New OrderItem
                shipped.OrderID = o.ID
                shipped.ProductID = "S" & Guid.NewGuid.ToString("N").Substring(0, 12)
                shipped.DisplayName = "Shipped item"
                shipped.Qty = 1
                shipped.LineTotal = 30D
                shipped.InventoryKey = "0"
                shipped.GiftWrap = True
                shipped.PackageID = pkg.ID
                Assert.True(OrderServices.OrderItems.CreateNew(shipped))
                ' Reloads so Items include the new shipped line; the billing address is set on the
                ' reloaded object afterwards, as the earlier one is discarded.
                o = OrderServices.GetExistingOrder(o.ID)
                o.BillingAddress.CountryCode = "US"
                o.BillingAddress.PostalCode = billingZip

                Assert.True(TaxServices.CalculateTaxForOrder(o, Nothing))
                ' 5% of the 20.00 line at the billing address; 10% of 30.00, of 2.00 gift wrap and of 10.00
                ' shipping at the package's destination.
                Assert.Equal(1D + 3D + 0.2D + 1D, o.TaxTotal)
                ' The non-shipping line keeps 1.00, i.e. 5 percent of 20.00, so the billing rate
                ' went to that line alone.
                Assert.Equal(1D, Array.Find(o.Items, Function(i) i.NonShipping).LineTaxTotal)

                Dim exempt As New Membership.UserAccount
                exempt.TaxExempt = True
                ' Recalculating the same order for a tax-exempt account must clear both the total
                ' and each line's tax left by the previous call.
                Assert.True(TaxServices.CalculateTaxForOrder(o, exempt))
                Assert.Equal(0D, o.TaxTotal)
                Assert.All(o.Items, Sub(i) Assert.Equal(0D, i.LineTaxTotal))
            End Using
        Finally
            ' Deleted in Finally so the rows go even when an assertion fails and never reach later
            ' tax lookups.
            TaxServices.DeleteTax(atBilling.ID)
            TaxServices.DeleteTax(atDestination.ID)
        End Try
    End Sub

    <Fact>
    Public Sub ARateOfThreeDecimalsIsKeptAndCharged()
        Dim zip As String = Guid.NewGuid.ToString("N").Substring(0, 10)
        Dim t As Tax = NewTax(zip, 8.875)
        Try
            Dim loaded As New Tax
            Assert.True(loaded.Load(t.ID))
            Assert.Equal(8.875, loaded.Rate)
            Using New WebRequestScope()
                PaymentTests.Settings(True)
                HttpContext.Current.Application("ChargeTaxOnNonShippingItems") = "1"
                Dim o As Order = PaymentTests.NewOrder(Nothing)
                o.BillingAddress.CountryCode = "US"
                o.BillingAddress.PostalCode = zip
                ' Worked: 790 × 0.08875 = 70.1125, so the total is expected unrounded, to four
                ' decimals.
                o.Items(0).LineTotal = 790D
                Assert.True(TaxServices.CalculateTaxForOrder(o, Nothing))
                Assert.Equal(70.1125D, o.TaxTotal)
            End Using
        Finally
            TaxServices.DeleteTax(t.ID)
        End Try
    End Sub

    <Fact>
    Public Sub TaxRulesAndClassesAreKept()
        Dim t As Tax = NewTax(Guid.NewGuid.ToString("N").Substring(0, 10), 7.25)
        ' RegionID changes after the first Save, so Update must be what writes it.
        t.RegionID = 12
        Assert.True(t.Update())
        Dim loaded As New Tax
        Assert.True(loaded.Load(t.ID))
        Assert.Equal(7.25, loaded.Rate)
        Assert.Equal(12, loaded.RegionID)
        ' ListTaxes gives a DataTable whose Select filter must find exactly one row with this ID.
        Assert.Single(TaxServices.ListTaxes().Select("ID = " & t.ID))
        Assert.True(TaxServices.DeleteTax(t.ID))
        Assert.False(loaded.Load(t.ID))

        Dim c As TaxClass = TaxServices.TaxesClasses.CreateNewTaxClass("Class " & Guid.NewGuid.ToString("N"))
        c.DisplayName &= " renamed"
        Assert.True(c.Update())
        ' A TaxClass built from the ID reads the row again, so equal names show the rename was
        ' stored.
        Assert.Equal(c.DisplayName, New TaxClass(c.ID).DisplayName)
        Assert.Single(TaxServices.TaxesClasses.ListTaxClasses().Select("ID = " & c.ID))
        Assert.True(TaxServices.TaxesClasses.DeleteTaxClass(c.ID))
        ' A second delete of the same class returns False.
        Assert.False(TaxServices.TaxesClasses.DeleteTaxClass(c.ID))
    End Sub

End Class
