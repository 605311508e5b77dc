' Loads, saves and deletes order line items through DataFunctions, opening and disposing a new
' data-access object in every call. CreateNew runs ValidateForSave before writing and copies the
' database-generated ID back into the passed item; Update writes the same fields for an existing
' ID without validating. GetByID maps a stored row into an OrderItem and resolves its ship-from
' address from the drop-ship mode. The two-argument Delete can put the line's quantity back into
' stock before removing the row, the reverse of the stock OrderServices takes when it adds an item
' to a cart.
Imports TorriTra.IXNOTRO.Core.Orders
Imports TorriTra.IXNOTRO.DataLayer

Partial Public NotInheritable Class OrderServices
    Public NotInheritable Class OrderItems
        Private Sub New()
            'private construtor, no instantiation allowed
        End Sub

        ''' <summary>
        ''' Checks every rule rather than stopping at the first failure. OrderID 0 passes; only
        ''' negatives fail. ProductID and DisplayName must be set, since Length on Nothing throws. A
        ''' Qty below 1 is rewritten to -1 on the caller's item because oi is ByRef, so a failed
        ''' save still changes Qty: Qty 0 comes back as -1.
        ''' </summary>
        Private Shared Function ValidateForSave(ByRef oi As OrderItem) As Boolean
            Dim Result As Boolean = True
            If oi.OrderID < 0 Then Result = False
            If oi.ProductID.Length < 1 Then Result = False
            If oi.DisplayName.Length < 1 Then Result = False
            If oi.Qty < 1 Then
                oi.Qty = -1
                Result = False
            End If
            Return Result
        End Function

        ''' <summary>Creates a new OrderItem record - ID will be generated automatically. Returns True on success.</summary>
        ''' <remarks></remarks>
        Public Shared Function CreateNew(ByRef oi As OrderItem) As Boolean
            Dim df As DataFunctions
            Dim i As Integer
            Dim Success As Boolean

            Success = False
            ' A failed validation returns before any data access is created.
            If ValidateForSave(oi) = False Then Return False
            df = New DataFunctions(WebAppSettings.ConnectionString)

            i = 0
            Try
                ' ExtraInformation is stored as its XML text. If it is Nothing, GetXml throws and
                ' the Catch below swallows it.
                i = df.OrderItem_Save( _
                oi.OrderID, _
                oi.ProductID, _
                oi.DisplayName, _
                oi.OriginalBasePrice, _
                oi.SitePrice, _
                oi.AdjustedSitePrice, _
                oi.siteCost, _
                oi.Qty, _
                oi.LineTotal, _
                oi.LineTaxTotal, _
                oi.PackageID, _
                oi.StatusCode, _
                oi.ShipSeparately, _
                oi.NonShipping, _
                oi.DropShipAddressID, _
                oi.DropShipMode, _
                oi.TaxClass, _
                oi.TaxExempt, _
                oi.Weight, _
                oi.Length, _
                oi.Width, _
                oi.Height, _
                oi.MinimumQty, _
                oi.DisplayDescription, _
                oi.ImageURL, _
                oi.ExtraInformation.GetXml(), _
                oi.GiftWrap, _
                oi.GiftWrapMessage, _
                oi.GiftWrapAllowed, _
                oi.InventoryKey, _
                oi.ShippingCost, _
                oi.QtyShipped, _
                oi.QtyReturned, _
                oi.ParentID _
                )
                ' Only a positive returned ID counts as saved, and that ID is copied onto the
                ' caller's item. Any exception is swallowed, leaving oi.ID unchanged and the
                ' result False.
                If i > 0 Then
                    oi.ID = i
                    Success = True
                End If
            Catch ex As Exception
            End Try
            df.Dispose()
            df = Nothing
            Return Success
        End Function

        ''' <summary>
        ''' Always returns an OrderItem. When no row is found it is a blank new object, so callers
        ''' test ID &gt; 0 rather than Nothing, as the two-argument Delete does.
        ''' </summary>
        Public Shared Function GetByID(ByVal orderItemID As Integer) As OrderItem
            Dim dt As DataTable
            Dim df As DataFunctions
            Dim result As New OrderItem()

            df = New DataFunctions(WebAppSettings.ConnectionString)
            dt = df.OrderItem_Load(orderItemID)
            ' The data-access object is released before mapping; the fields are read from the
            ' returned DataTable.
            df.Dispose()
            df = Nothing

            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then

                    Dim dr As System.Data.DataRow = dt.Rows(0)
                    ' The columns cast directly here must not be NULL, or the cast throws. The
                    ' nullable ones are guarded further down.
                    result.ID = CType(dr("id"), Integer)
                    result.OrderID = CType(dr("orderID"), Integer)
                    result.ProductID = CType(dr("productID"), String)
                    result.Qty = CType(dr("qty"), Integer)
                    result.DisplayName = CType(dr("DisplayName"), String)
                    result.OriginalBasePrice = CType(dr("OriginalBasePrice"), Decimal)
                    result.SitePrice = CType(dr("SitePrice"), Decimal)
                    result.AdjustedSitePrice = CType(dr("AdjustedSitePrice"), Decimal)
                    result.SiteCost = CType(dr("SiteCost"), Decimal)
                    result.TaxExempt = CType(dr("TaxExempt"), Boolean)
                    result.TaxClass = CType(dr("TaxClass"), Integer)

                    result.NonShipping = CType(dr("NonShipping"), Boolean)
                    result.ShipSeparately = CType(dr("ShipSeparately"), Boolean)

                    Dim dmode As Interfaces.DropShipMode = CType(CInt(dr("DropShipMode")), Interfaces.DropShipMode)
                    result.DropShipMode = dmode
                    result.DropShipAddressID = CType(dr("DropShipAddressID"), Integer)

                    ' The ship-from address comes from the manufacturer or vendor whose ID is in
                    ' DropShipAddressID. The store's ContactAddress is used when that lookup
                    ' returns Nothing, and for StoreContact or any other mode.
                    Select Case dmode
                        Case Interfaces.DropShipMode.SupplierFromManufacturers
                            Dim m As Contacts.Manufacturer
                            m = ContactServices.Manufacturers.GetManufacturer(result.DropShipAddressID)
                            If m IsNot Nothing Then
                                result.SourceAddress = m.Address
                            Else
                                result.SourceAddress = WebAppSettings.ContactAddress
                            End If
                            m = Nothing
                        Case Interfaces.DropShipMode.StoreContact
                            result.SourceAddress = WebAppSettings.ContactAddress
                        Case Interfaces.DropShipMode.SupplierFromVendors
                            Dim v As Contacts.Vendor
                            v = ContactServices.Vendors.GetVendor(result.DropShipAddressID)
                            If v IsNot Nothing Then
                                result.SourceAddress = v.Address
                            Else
                                result.SourceAddress = WebAppSettings.ContactAddress
                            End If
                            v = Nothing
                        Case Else
                            result.SourceAddress = WebAppSettings.ContactAddress
                    End Select

                    result.LineTotal = CType(dr("LineTotal"), Decimal)
                    result.LineTaxTotal = CType(dr("LineTaxTotal"), Decimal)
                    result.PackageID = CType(dr("PackageID"), Integer)
                    result.StatusCode = CType(CInt(dr("StatusCode")), OrderItemStatusCode)
                    ' A NULL status name is shown as Unknown instead of failing the load.
                    If Not dr.IsNull("StatusName") Then
                        result.StatusName = CType(dr("StatusName"), String)
                    Else
                        result.StatusName = "Unknown"
                    End If

                    result.Weight = CType(dr("Weight"), Double)
                    result.Length = CDbl(dr("Length"))
                    result.Height = CDbl(dr("Height"))
                    result.Width = CDbl(dr("Width"))
                    result.MinimumQty = CType(dr("MinimumQty"), Integer)
                    result.DisplayDescription = CType(dr("DisplayDescription"), String)
                    result.ImageURL = CStr(dr("ImageURL"))

                    ' The stored XML is read into ExtraInformation as a DataSet. A parse failure
                    ' is rethrown as BVObjectLoadException wrapping the original exception, so bad
                    ' XML stops the whole load.
                    If Not dr.IsNull("ExtraInformation") Then
                        Dim extraInfo As String
                        extraInfo = CType(dr("ExtraInformation"), String)
                        Try
                            DirectCast(result.ExtraInformation, System.Data.DataSet).ReadXml( _
                                New IO.StringReader(extraInfo))
                        Catch ex As Exception
                            Throw New Exceptions.BVObjectLoadException( _
                                "Error Loading Extra Info XML for order item", ex)
                        End Try

                    End If

                    ' Only a stored value of 1 turns the flag on; any other value reads as False.
                    If (dr("GiftWrap") = 1) Then
                        result.GiftWrap = True
                    Else
                        result.GiftWrap = False
                    End If

                    result.GiftWrapMessage = CType(dr("GiftWrapMessage"), String)

                    If (dr("GiftWrapAllowed") = 1) Then
                        result.GiftWrapAllowed = True
                    Else
                        result.GiftWrapAllowed = False
                    End If

                    result.InventoryKey = CType(dr("InventoryKey"), String)

                    ' These four columns may be NULL. When they are, the fields keep the values
                    ' the new OrderItem started with.
                    If (Not dr.IsNull("ShippingCost")) Then
                        result.ShippingCost = CType(dr("ShippingCost"), Decimal)
                    End If

                    If (Not dr.IsNull("QtyShipped")) Then
                        result.QtyShipped = CInt(dr("QtyShipped"))
                    End If

                    If (Not dr.IsNull("QtyReturned")) Then
                        result.QtyReturned = CInt(dr("QtyReturned"))
                    End If

                    If (Not dr.IsNull("ParentID")) Then
                        result.ParentID = CInt(dr("ParentID"))
                    End If

                    dr = Nothing
                End If
            End If
            Return result
        End Function

        ''' <summary>
        ''' Writes every field for oi.ID without the checks CreateNew runs. Exceptions from the data
        ''' layer are not caught here, and the data layer's Boolean is returned as is.
        ''' </summary>
        Public Shared Function Update(ByRef oi As OrderItem) As Boolean
            Dim result As Boolean = False
            Dim df As DataFunctions

            df = New DataFunctions(WebAppSettings.ConnectionString)
            result = df.OrderItem_Update( _
            oi.ID, _
            oi.OrderID, _
            oi.ProductID, _
            oi.DisplayName, _
            oi.OriginalBasePrice, _
            oi.SitePrice, _
            oi.AdjustedSitePrice, _
            oi.SiteCost, _
            oi.Qty, _
            oi.LineTotal, _
            oi.LineTaxTotal, _
            oi.PackageID, _
            oi.StatusCode, _
            oi.ShipSeparately, _
            oi.NonShipping, _
            oi.DropShipAddressID, _
            oi.DropShipMode, _
            oi.TaxClass, _
            oi.TaxExempt, _
            oi.Weight, _
            oi.Length, _
            oi.Width, _
            oi.Height, _
            oi.MinimumQty, _
            oi.DisplayDescription, _
            oi.ImageURL, _
            oi.ExtraInformation.GetXml(), _
            oi.GiftWrap, _
            oi.GiftWrapMessage, _
            oi.GiftWrapAllowed, _
            oi.InventoryKey, _
            oi.ShippingCost, _
            oi.QtyShipped, _
            oi.QtyReturned, _
            oi.ParentID _
            )
            df.Dispose()
            df = Nothing

            Return result
        End Function

        ''' <summary>
        ''' Removes the row only and leaves stock untouched.
        ''' </summary>
        <Obsolete()> _
        Public Shared Function Delete(ByVal orderItemID As Integer) As Boolean
            Dim result As Boolean = False
            Dim df As DataFunctions

            df = New DataFunctions(WebAppSettings.ConnectionString)
            result = df.OrderItem_Delete(orderItemID)
            df.Dispose()
            df = Nothing

            Return result
        End Function

        ''' <summary>
        ''' With returnInventory set, the item is loaded first and its Qty is added back to stock:
        ''' keyed stock unless InventoryKey is "0", product-level stock otherwise. Stock is adjusted
        ''' before the row is deleted, so a failed delete still leaves the stock raised. An item
        ''' that cannot be loaded gets no stock change, but the delete is still attempted.
        ''' </summary>
        Public Shared Function Delete(ByVal orderItemID As Integer, ByVal returnInventory As Boolean) As Boolean
            Dim result As Boolean = False

            If returnInventory Then
                Dim orderItem As OrderItem = OrderServices.OrderItems.GetByID(orderItemID)
                If orderItem IsNot Nothing AndAlso orderItem.ID > 0 Then
                    If (orderItem.InventoryKey <> "0") Then
                        CatalogServices.ProductInventory.AdjustProductKeyInventory(orderItem.ProductID, orderItem.InventoryKey, orderItem.Qty)
                    Else
                        CatalogServices.ProductInventory.AdjustProductInventory(orderItem.ProductID, orderItem.Qty)
                    End If
                End If
            End If

            Dim df As DataFunctions
            df = New DataFunctions(WebAppSettings.ConnectionString)
            result = df.OrderItem_Delete(orderItemID)
            df.Dispose()
            df = Nothing

            Return result
        End Function

        Public Shared Function GetStatusCodes() As DataTable
            Dim df As DataFunctions
            Dim dt As New DataTable

            df = New DataFunctions(WebAppSettings.ConnectionString)
            dt = df.Orders_GetOrderItemStatusCodes()
            df.Dispose()
            df = Nothing
            Return dt

        End Function

        ''' <summary>
        ''' Returns "unknown" for a Nothing item, otherwise the ProductID. The first
        ''' ExtraInformationDictionary row whose first column equals BVDISPLAYSKU overrides that
        ''' with its second column; for example, a row (BVDISPLAYSKU, ABC-1) gives ABC-1. With no
        ''' rows the loop body never runs.
        ''' </summary>
        Public Shared Function GetDisplaySKUForItem(ByRef oi As OrderItem) As String

            Dim TempSKU As String = "unknown"
            If oi IsNot Nothing Then
                TempSKU = oi.ProductID

                If oi.ExtraInformation IsNot Nothing Then
                    Dim i As Integer = 0
                    Do Until i = oi.ExtraInformation.ExtraInformationDictionary.Rows.Count
                        If oi.ExtraInformation.ExtraInformationDictionary.Rows(i).Item(0) = "BVDISPLAYSKU" Then
                            TempSKU = CStr(oi.ExtraInformation.ExtraInformationDictionary.Rows(i).Item(1))
                            Exit Do
                        End If
                        i += 1
                    Loop
                End If
            End If
            Return TempSKU
        End Function

    End Class
End Class
