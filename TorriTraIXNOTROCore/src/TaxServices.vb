Imports System.Data
Imports TorriTra.IXNOTRO.DataLayer
Imports System
Imports System.Collections.Generic
Public NotInheritable Class TaxServices

    Private Sub New()

    End Sub

    Public Shared Function ListTaxes() As Data.DataTable
        ' A new data connection is opened per call. LoadTaxes calls this at most once per
        ' calculation.
        Dim dal As New TorriTra.IXNOTRO.DataLayer.DataFunctions(WebAppSettings.ConnectionString)
        Dim myTable As Data.DataTable = dal.Tax_GetAll
        dal.Dispose()
        dal = Nothing
        Return myTable
    End Function
    Public Shared Function DeleteTax(ByVal id As Integer) As Boolean
        Dim dal As New DataFunctions(WebAppSettings.ConnectionString)
        Dim returnValue As Boolean = dal.Tax_Delete(id)
        dal.Dispose()
        dal = Nothing
        Return returnValue
    End Function

#Region " Calculate Tax "
    ' Calculates the taxes of an order for the given user account.
    '
    ' For Each order package the following is performed:
    '     For each item in the package, all taxes in the tax list are applied
    '     for the package's destination address and added to the order's tax total.
    '
    ' Returns True.
    Public Shared Function CalculateTaxForOrder(ByRef o As TorriTra.IXNOTRO.Core.Orders.Order, ByRef u As TorriTra.IXNOTRO.Core.Membership.UserAccount) As Boolean
        Dim returnValue As Boolean = True
        ' All line taxes are zeroed and saved first, so tax-exempt users or disabled settings
        ' end with zero tax rather than stale amounts.
        ClearAllTaxes(o)
        Dim taxable As Boolean = True
        If u IsNot Nothing Then
            If u.TaxExempt = True Then
                taxable = False
            End If
        End If
        If taxable = True Then
            Dim taxList As New ArrayList
            ' Shared between both branches so the tax table is read at most once even when
            ' packages and non-shipping items are both taxed.
            Dim loaded As Boolean = False

            If Not o.Packages Is Nothing Then
                LoadTaxes(taxList, loaded)
                Dim package As TorriTra.IXNOTRO.Core.Shipping.Package
                For Each package In o.Packages
                    ' Accumulates onto TaxTotal, which ClearAllTaxes has set to 0.
                    o.TaxTotal += CalculateTaxForPackage(o, package, taxList)
                Next
            End If

            ' Calculate tax for any non-shipping items
            If WebAppSettings.ChargeTaxOnNonShippingItems Then
                LoadTaxes(taxList, loaded)
                ' Non-shipping items are taxed at the billing address, since they have no
                ' destination.
                o.TaxTotal += CalculateTaxForNonShippingItems(o, taxList)
            End If
        End If
        Return returnValue
    End Function

    ' Calculates total tax for all items of a package, giftwrap and shipping cost.
    Private Shared Function CalculateTaxForPackage(ByRef o As TorriTra.IXNOTRO.Core.Orders.Order, ByRef p As TorriTra.IXNOTRO.Core.Shipping.Package, ByVal t As ArrayList) As Decimal
        Dim returnValue As Decimal = 0
        Dim oi As ArrayList = o.GetItemsForPackage(p.ID)

        If Not oi Is Nothing Then
            For v As Integer = 0 To oi.Count - 1 ' For each item in the package,
                For i As Integer = 0 To t.Count - 1 ' call ApplyTax for each tax on the tax list
                    CType(t(i), TorriTra.IXNOTRO.Core.Taxes.Tax).ApplyTax(CType(oi(v), Orders.OrderItem), p.DestinationAddress)
                Next
                ' LineTaxTotal is read only after every tax on the list has been applied to
                ' the item.
                returnValue += CType(oi(v), Orders.OrderItem).LineTaxTotal
            Next

        End If
        If WebAppSettings.ChargeTaxOnGiftWrap Then
            If Not oi Is Nothing Then
                Dim giftWrapTotal As Decimal = 0
                For v As Integer = 0 To oi.Count - 1 ' calculates gift wrap total.
                    If oi(v).GiftWrap = True Then
                        ' Gift wrap is taxed as one combined amount. A charge of 2.50 on
                        ' quantities 2 and 1 gives 7.50 taxable.
                        giftWrapTotal += (WebAppSettings.GiftWrapCharge * oi(v).Qty)
                    End If
                Next
                ' adds the tax on the gift wrap total.
                returnValue += TaxAmount(giftWrapTotal, p.DestinationAddress, t)
            End If
        End If
        If WebAppSettings.ChargeTaxOnShipping Then
            ' Shipping cost is taxed at the package's destination address.
            returnValue += TaxAmount(p.ShippingCost, p.DestinationAddress, t)
        End If
        oi = Nothing
        Return returnValue
    End Function

    ' Calculates tax for all non-shipping items.
    Private Shared Function CalculateTaxForNonShippingItems(ByRef o As TorriTra.IXNOTRO.Core.Orders.Order, ByVal t As ArrayList) As Decimal
        Dim returnValue As Decimal = 0
        Dim oi As ArrayList = o.GetNonShippingItems()

        If Not oi Is Nothing Then
            For v As Integer = 0 To oi.Count - 1 ' For each non-shipping item on the order,
                For i As Integer = 0 To t.Count - 1 ' call ApplyTax for each tax on the tax list
                    CType(t(i), TorriTra.IXNOTRO.Core.Taxes.Tax).ApplyTax(CType(oi(v), Orders.OrderItem), o.BillingAddress)
                Next
                returnValue += CType(oi(v), Orders.OrderItem).LineTaxTotal
            Next

        End If
        If WebAppSettings.ChargeTaxOnGiftWrap Then
            If Not oi Is Nothing Then
                Dim giftWrapTotal As Decimal = 0
                For v As Integer = 0 To oi.Count - 1 ' calculates gift wrap total.
                    If oi(v).GiftWrap = True Then
                        giftWrapTotal += (WebAppSettings.GiftWrapCharge * oi(v).Qty)
                    End If
                Next
                ' adds the tax on the gift wrap total.
                returnValue += TaxAmount(giftWrapTotal, o.BillingAddress, t)
            End If
        End If
        oi = Nothing
        Return returnValue
    End Function

    ' Adds all taxes to an array list if they are not loaded yet.
    Private Shared Sub LoadTaxes(ByRef l As ArrayList, ByRef loaded As Boolean)
        ' ByRef, so a Nothing list is replaced for the caller too.
        If l Is Nothing Then l = New ArrayList
        If Not loaded Then
            Dim dt As Data.DataTable = ListTaxes()
            ' If the table is Nothing, loaded stays False and a later call tries again. Both
            ' callers then see an empty tax list.
            If Not dt Is Nothing Then
                For i As Integer = 0 To dt.Rows.Count - 1
                    Dim t As Core.Taxes.Tax = New Taxes.Tax
                    Dim row As DataRow = dt.Rows(i)
                    ' Every column must be present and non-null. A DBNull value fails the cast
                    ' and the exception propagates out of CalculateTaxForOrder.
                    t.LoadWithData(CType(row("id"), Integer), _
                        CType(row("CountryCode"), String), _
                         CType(row("RegionCode"), Integer), _
                         CType(row("PostalCode"), String), _
                         CType(row("TaxClass"), Integer), _
                         CType(row("Rate"), Double))
                    l.Add(t)
                    t = Nothing
                    row = Nothing
                Next
                loaded = True
            End If

        End If
    End Sub
    ' Sets the order's TaxTotal property as well as all orderItem's LineTaxTotal properties to 0, and saves them.
    Private Shared Function ClearAllTaxes(ByVal o As TorriTra.IXNOTRO.Core.Orders.Order) As Boolean
        o.TaxTotal = 0.0
        If (Not o.Items Is Nothing) Then
            For Each oi As TorriTra.IXNOTRO.Core.Orders.OrderItem In o.Items
                oi.LineTaxTotal = 0.0
                ' Saves each item, one update per item, even when the order is later found
                ' tax-exempt.
                OrderServices.OrderItems.Update(oi)
            Next
        End If
        Return True
    End Function

    ' Calculates total tax amount for the taxableAmount entered (line total, shippingCost or giftWrap)
    ' and loops though each tax in the tax list to add the amounts.
    Private Shared Function TaxAmount(ByVal taxableAmount As Decimal, ByVal deliveryAddress As TorriTra.IXNOTRO.Core.Contacts.Address, ByVal taxList As ArrayList) As Decimal
        Dim returnValue As Decimal = 0.0
        For i As Integer = 0 To taxList.Count - 1
            ' Each tax decides its own amount for the address. The result is the sum across
            ' all taxes.
            returnValue += CType(taxList(i), TorriTra.IXNOTRO.Core.Taxes.Tax).TaxAmount(taxableAmount, deliveryAddress)
        Next
        Return returnValue
    End Function
#End Region

    Public NotInheritable Class TaxesClasses

        Private Sub New()
        End Sub

        Public Shared Function ListTaxClasses() As Data.DataTable
            Dim dal As New TorriTra.IXNOTRO.DataLayer.DataFunctions(WebAppSettings.ConnectionString)
            Dim myTable As Data.DataTable = dal.TaxClass_GetAll
            dal.Dispose()
            dal = Nothing
            Return myTable
        End Function
        ''' <summary>
        ''' Returns Nothing when the save fails.
        ''' </summary>
        Public Shared Function CreateNewTaxClass(ByVal taxName As String) As Core.Taxes.TaxClass
            Dim taxClass As New Core.Taxes.TaxClass
            taxClass.DisplayName = taxName
            If taxClass.Save Then
                Return taxClass
            End If
            Return Nothing
        End Function
        Public Shared Function DeleteTaxClass(ByVal id As Integer) As Boolean
            Dim dal As New DataFunctions(WebAppSettings.ConnectionString)
            Dim returnValue As Boolean = dal.TaxClass_Delete(id)
            dal.Dispose()
            dal = Nothing
            Return returnValue
        End Function

    End Class
End Class
