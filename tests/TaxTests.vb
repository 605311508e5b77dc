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

    ' Packages (taxed at their destination) need the package procedures of the shipping file; this
    ' covers the items without shipping, taxed at the billing address.
    <Fact>
    Public Sub OrderTaxIsChargedAtTheBillingAddressUnlessTheUserIsExempt()
        Dim billingZip As String = Guid.NewGuid.ToString("N").Substring(0, 10)
        Dim atBilling As Tax = NewTax(billingZip, 5)
        Dim elsewhere As Tax = NewTax(billingZip & "X", 10)
        Try
            Using New WebRequestScope()
                PaymentTests.Settings(True)
                HttpContext.Current.Application("ChargeTaxOnNonShippingItems") = "1"
                HttpContext.Current.Application("ChargeTaxOnGiftWrap") = "1"
                HttpContext.Current.Application("GiftWrapCharge") = "2"
                Dim o As Order = PaymentTests.NewOrder(Nothing)
                o.BillingAddress.CountryCode = "US"
                o.BillingAddress.PostalCode = billingZip
                o.Items(0).GiftWrap = True
                Assert.True(TaxServices.CalculateTaxForOrder(o, Nothing))
                ' 5% of the 20.00 line and of 2 x 2.00 gift wrap.
                Assert.Equal(1.2D, o.TaxTotal)
                Assert.Equal(1D, o.Items(0).LineTaxTotal)

                Dim exempt As New Membership.UserAccount
                exempt.TaxExempt = True
                Assert.True(TaxServices.CalculateTaxForOrder(o, exempt))
                Assert.Equal(0D, o.TaxTotal)
                Assert.Equal(0D, o.Items(0).LineTaxTotal)
            End Using
        Finally
            TaxServices.DeleteTax(atBilling.ID)
            TaxServices.DeleteTax(elsewhere.ID)
        End Try
    End Sub

    <Fact>
    Public Sub TaxRulesAndClassesAreKept()
        Dim t As Tax = NewTax(Guid.NewGuid.ToString("N").Substring(0, 10), 7.25)
        t.RegionID = 12
        Assert.True(t.Update())
        Dim loaded As New Tax
        Assert.True(loaded.Load(t.ID))
        Assert.Equal(7.25, loaded.Rate)
        Assert.Equal(12, loaded.RegionID)
        Assert.Single(TaxServices.ListTaxes().Select("ID = " & t.ID))
        Assert.True(TaxServices.DeleteTax(t.ID))
        Assert.False(loaded.Load(t.ID))

        Dim c As TaxClass = TaxServices.TaxesClasses.CreateNewTaxClass("Class " & Guid.NewGuid.ToString("N"))
        c.DisplayName &= " renamed"
        Assert.True(c.Update())
        Assert.Equal(c.DisplayName, New TaxClass(c.ID).DisplayName)
        Assert.Single(TaxServices.TaxesClasses.ListTaxClasses().Select("ID = " & c.ID))
        Assert.True(TaxServices.TaxesClasses.DeleteTaxClass(c.ID))
        Assert.False(TaxServices.TaxesClasses.DeleteTaxClass(c.ID))
    End Sub

End Class
