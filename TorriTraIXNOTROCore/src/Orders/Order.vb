' Models a shopping cart that becomes an order. It holds totals, status codes, a billing address
' and arrays of items, packages, coupons, notes and payments, and stores them through a
' data-functions object built from the configured connection string. A new cart must get a
' database ID from GenerateNewID before items and packages can be tied to it. Load fills the
' fields and arrays from a multi-table DataSet, and Save or SaveWithoutCalculate write items,
' packages and the order row back. Calculate runs a fixed chain of total steps to produce
' GrandTotal, and the package methods group shipping items by address.
Imports System.Xml
Imports System.Xml.Serialization
Imports TorriTra.IXNOTRO.Core.Orders
Imports TorriTra.IXNOTRO.Core.Payment
Imports TorriTra.IXNOTRO.Core.Membership
Imports TorriTra.IXNOTRO.Core.Shipping
Imports TorriTra.IXNOTRO.Core.Contacts
Imports TorriTra.IXNOTRO.Core.Catalog

Imports TorriTra.IXNOTRO.Interfaces

Namespace Orders

    ''' <summary>
    ''' Represents a shopping cart during active shopping in your store 
    ''' as well as an order after the cart has been processed.
    ''' </summary> 
    ''' <remarks>
    ''' The various totals are not calculated when the order is loaded.
    ''' Call the Calculate() method to perform the calculations.
    ''' </remarks>
    <Serializable(), XmlTypeAttribute(Namespace:="http://www.torritra.com/ixnotro2004/schemas/2004/05/17/Orders/Order")> Public Class Order

        ''' <summary>
        ''' Created in the constructor from WebAppSettings.ConnectionString; every order-row read
        ''' and write in this class (GenerateNewID, UpdateOrder, Load, LoadItems, LoadPackages) goes
        ''' through this one instance.
        ''' </summary>
        Private _data As DataLayer.DataFunctions

        Private _BillingAddress As Contacts.Address
        Private _Items() As OrderItem
        Private _Packages() As Shipping.Package
        Private _Notes() As OrderNote
        Private _Coupons() As String
        Private _Payments() As OrderPayment
        Private _AffiliateID As Integer = 0
        Private _CompletedOrderID As String = ""
        Private _DownloadKey As String = ""
        ''' <summary>
        ''' GrandTotal and the other money fields are stored results of Calculate; they are not
        ''' recomputed when the order is loaded, so they only reflect the items and packages as of
        ''' the last Calculate or save.
        ''' </summary>
        Private _GrandTotal As Decimal = 0
        Private _HandlingFee As Decimal = 0
        ''' <summary>
        ''' -1 marks an order that has no database row yet; GenerateNewID replaces it with the ID
        ''' returned by the insert, and UpdateOrder writes against whatever value is here.
        ''' </summary>
        Private _ID As Integer = -1
        ''' <summary>
        ''' Both timestamp fields hold UTC; the LastUpdated and TimeOfOrder properties convert to
        ''' and from local time, while the UTC-suffixed properties read and write the field
        ''' unchanged.
        ''' </summary>
        Private _LastUpdated As DateTime = DateTime.UtcNow
        Private _OrderDiscountsTotal As Decimal = 0
        ''' <summary>
        ''' Payment and order status are kept as raw integers and converted to and from their enums
        ''' in the PaymentStatus and StatusCode properties, so these integers are what the data
        ''' layer receives.
        ''' </summary>
        Private _PaymentStatus As Int32 = 10
        Private _Salt As String = ""
        Private _SaveFailureMessage As String = ""
        Private _ShippingDiscountsTotal As Decimal = 0
        Private _ShippingTotal As Decimal = 0
        Private _StatusCode As Int32 = 1
        Private _StatusName As String = ""
        Private _SubTotal As Decimal = 0
        Private _TaxTotal As Decimal = 0
        Private _TimeOfOrder As DateTime = DateTime.UtcNow
        Private _UserID As Integer = 0
        Private _UserName As String = ""
        Private _GiftWrapCharge As Decimal = 0
        Private _Instructions As String = String.Empty
        Private _ShippingStatus As OrderShippingStatus = OrderShippingStatus.Unshipped

        ''' <summary>
        ''' Notes, Coupons and Payments stay Nothing until GenerateNewID sets them to empty arrays
        ''' or Load fills them from the matching result tables, so callers must allow for Nothing on
        ''' an order that came from neither.
        ''' </summary>
        Public Property Notes() As OrderNote()
            Get
                Return _Notes
            End Get
            Set(ByVal Value As OrderNote())
                _Notes = Value
            End Set
        End Property

        Public Property Coupons() As String()
            Get
                Return _Coupons
            End Get
            Set(ByVal Value As String())
                _Coupons = Value
            End Set
        End Property

        Public Property Payments() As OrderPayment()
            Get
                Return _Payments
            End Get
            Set(ByVal Value As OrderPayment())
                _Payments = Value
            End Set
        End Property

        ''' <summary>
        ''' UpdateOrder and Calculate iterate this array directly, and elements with Qty of zero or
        ''' less are deleted from the store on the next save while remaining in memory.
        ''' </summary>
        Public Property Items() As OrderItem()
            Get
                Return _Items
            End Get
            Set(ByVal value() As OrderItem)
                _Items = value
            End Set
        End Property

        Public Property BillingAddress() As TorriTra.IXNOTRO.Core.Contacts.Address
            Get
                Return _BillingAddress
            End Get
            Set(ByVal value As TorriTra.IXNOTRO.Core.Contacts.Address)
                _BillingAddress = value
            End Set
        End Property

        Public Property ID() As Integer
            Get
                Return _ID
            End Get
            Set(ByVal Value As Integer)
                _ID = Value
            End Set
        End Property

        Public Property CompletedOrderID() As String
            Get
                Return _CompletedOrderID
            End Get
            Set(ByVal Value As String)
                _CompletedOrderID = Value
            End Set
        End Property

        Public Property UserID() As Integer
            Get
                Return _UserID
            End Get
            Set(ByVal value As Integer)
                _UserID = value
            End Set
        End Property

        Public Property UserName() As String
            Get
                Return _UserName
            End Get
            Set(ByVal Value As String)
                _UserName = Value
            End Set
        End Property

        ''' <summary>
        ''' SubTotal, TaxTotal, HandlingFee, ShippingTotal and GrandTotal are all overwritten by
        ''' Calculate, so a value set here lasts only until the next Calculate or Save.
        ''' </summary>
        Public Property SubTotal() As Decimal
            Get
                Return _SubTotal
            End Get
            Set(ByVal Value As Decimal)
                _SubTotal = Value
            End Set
        End Property

        Public Property TaxTotal() As Decimal
            Get
                Return _TaxTotal
            End Get
            Set(ByVal Value As Decimal)
                _TaxTotal = Value
            End Set
        End Property

        Public Property HandlingFee() As Decimal
            Get
                Return _HandlingFee
            End Get
            Set(ByVal Value As Decimal)
                _HandlingFee = Value
            End Set
        End Property

        Public Property ShippingTotal() As Decimal
            Get
                Return _ShippingTotal
            End Get
            Set(ByVal Value As Decimal)
                _ShippingTotal = Value
            End Set
        End Property

        ''' <summary>
        ''' OrderDiscountsTotal and ShippingDiscountsTotal are inputs to Calculate rather than
        ''' results: Calculate subtracts them from the subtotal and shipping total but never assigns
        ''' them.
        ''' </summary>
        Public Property OrderDiscountsTotal() As Decimal
            Get
                Return _OrderDiscountsTotal
            End Get
            Set(ByVal Value As Decimal)
                _OrderDiscountsTotal = Value
            End Set
        End Property

        Public Property ShippingDiscountsTotal() As Decimal
            Get
                Return _ShippingDiscountsTotal
            End Get
            Set(ByVal Value As Decimal)
                _ShippingDiscountsTotal = Value
            End Set
        End Property

        Public Property GrandTotal() As Decimal
            Get
                Return _GrandTotal
            End Get
            Set(ByVal Value As Decimal)
                _GrandTotal = Value
            End Set
        End Property

        ''' <summary>
        ''' XML serialization uses this local-time view; the setter converts back so the field stays
        ''' in UTC, e.g. a Local-kind 10:00 in a UTC+2 zone is stored as 08:00.
        ''' </summary>
        <XmlElement(ElementName:="TimeOfOrder", DataType:="dateTime", Form:=Schema.XmlSchemaForm.Qualified, IsNullable:=False)> Public Property TimeOfOrder() As DateTime
            Get
                Return _TimeOfOrder.ToLocalTime()
            End Get
            Set(ByVal Value As DateTime)
                _TimeOfOrder = Value.ToUniversalTime()
            End Set
        End Property

        ''' <summary>
        ''' Excluded from XML so the time of order is serialized once, through the local-time
        ''' property above.
        ''' </summary>
        <XmlIgnore()> Public Property TimeOfOrderUTC() As DateTime
            Get
                Return _TimeOfOrder
            End Get
            Set(ByVal Value As DateTime)
                _TimeOfOrder = Value
            End Set
        End Property

        ''' <summary>
        ''' Order status code.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property StatusCode() As OrderStatusCode
            Get
                ' The integer field converts implicitly to the enum here; the setter keeps the
                ' integer and its translated name in step.
                Return _StatusCode
            End Get
            Set(ByVal value As OrderStatusCode)
                _StatusCode = Convert.ToInt32(value)
                _StatusName = OrderServices.TranslateStatusCodeToString(value)
            End Set
        End Property

        ''' <summary>
        ''' Instance of enum type OrderStatusCode as string.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property StatusName() As String
            Get
                ' The name is always derived from the current status code through OrderServices,
                ' so any value assigned to this property is discarded.
                Return OrderServices.TranslateStatusCodeToString(_StatusCode)
            End Get
            Set(ByVal Value As String)
            End Set
        End Property

        Public Property PaymentStatus() As OrderPaymentStatus
            Get
                Return _PaymentStatus
            End Get
            Set(ByVal value As OrderPaymentStatus)
                ' Convert.ToInt32 stores the enum's underlying number, which is what the data
                ' layer is passed on save.
                _PaymentStatus = Convert.ToInt32(value)
            End Set
        End Property

        Public Property AffiliateID() As Integer
            Get
                Return _AffiliateID
            End Get
            Set(ByVal Value As Integer)
                _AffiliateID = Value
            End Set
        End Property

        Public Property DownloadKey() As String
            Get
                Return _DownloadKey
            End Get
            Set(ByVal Value As String)
                _DownloadKey = Value
            End Set
        End Property

        Public Property ItemCount() As Integer
            Get
                ' Sums quantities rather than counting lines, e.g. lines with Qty 3 and Qty 2 give
                ' 5; with no items array the count is 0, and the setter discards its value.
                Dim retVal As Integer = 0

                If _Items IsNot Nothing Then
                    For Each item As OrderItem In _Items
                        retVal = retVal + item.Qty
                    Next
                End If

                Return retVal
            End Get
            Set(ByVal Value As Integer)
            End Set
        End Property

        Public Property Packages() As Shipping.Package()
            Get
                ' Only LoadPackages replaces this array; the setter discards assigned values, so
                ' packages change by going through the shipping services and reloading.
                Return _Packages
            End Get
            Set(ByVal Value As Shipping.Package())
            End Set
        End Property

        Public Property HasMultipleShippingAddresses() As Boolean
            Get
                ' A copy of the first package's destination is the baseline, and every package,
                ' including the first, is compared with it; destinations A, A, B give True, while
                ' a Nothing or empty package array gives False.
                If Packages IsNot Nothing Then
                    If Packages.Length < 1 Then
                        Return False
                    End If

                    Dim baselineAddress As New Contacts.Address
                    ContactServices.Addresses.Copy(Packages(0).DestinationAddress, baselineAddress)
                    Dim hasMultiples As Boolean = False
                    For Each pkg As Package In Packages
                        If Not ContactServices.Addresses.AreAddressesEqual(pkg.DestinationAddress, baselineAddress) Then
                            hasMultiples = True
                        End If
                    Next
                    baselineAddress = Nothing

                    Return hasMultiples
                Else : Return False
                End If
            End Get
            Set(ByVal value As Boolean)

            End Set
        End Property

        <XmlElement(ElementName:="LastUpdated", DataType:="dateTime", Form:=Schema.XmlSchemaForm.Qualified, IsNullable:=False)> Public Property LastUpdated() As DateTime
            Get
                ' Returned in local time for display and XML; the setter converts to UTC before
                ' storing.
                Return _LastUpdated.ToLocalTime()
            End Get
            Set(ByVal Value As DateTime)
                _LastUpdated = Value.ToUniversalTime()
            End Set
        End Property

        <XmlIgnore()> Public Property LastUpdatedUTC() As DateTime
            Get
                Return _LastUpdated
            End Get
            Set(ByVal Value As DateTime)
                _LastUpdated = Value
            End Set
        End Property

        Public Property ShippingItemsCount() As Integer
            Get
                ' Counts units that ship, skipping NonShipping lines: a shipping line of Qty 2
                ' plus a non-shipping line of Qty 1 gives 2, unlike GetShippingItemCount, which
                ' counts lines.
                Dim retVal As Integer = 0

                If Items IsNot Nothing Then
                    For Each item As OrderItem In Items
                        If Not item.NonShipping Then
                            retVal = retVal + item.Qty
                        End If
                    Next

                End If

                Return retVal
            End Get
            Set(ByVal Value As Integer)
            End Set
        End Property

        Public Property GiftWrapCharge() As Decimal
            Get
                ' Recomputed by CalculateGiftWrapCharges on every Calculate.
                Return _GiftWrapCharge
            End Get
            Set(ByVal value As Decimal)
                _GiftWrapCharge = value
            End Set
        End Property

        Public Property Instructions() As String
            Get
                Return _Instructions
            End Get
            Set(ByVal Value As String)
                _Instructions = Value
            End Set
        End Property

        Public Property Salt() As String
            Get
                ' GenerateNewID sets a fresh GUID string here, and Load passes this value to the
                ' TripleDES decoder for the stored card numbers of every payment row.
                Return _Salt
            End Get
            Set(ByVal Value As String)
                _Salt = Value
            End Set
        End Property

        Public Property ShippingStatus() As OrderShippingStatus
            Get
                Return _ShippingStatus
            End Get
            Set(ByVal value As OrderShippingStatus)
                _ShippingStatus = value
            End Set
        End Property

        ''' <summary>
        ''' Initialize a blank Order with default ID and timestamps
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
            ' The billing address is created up front so ToXml in the save paths and FromXml in
            ' Load, which has no Nothing check, have an object to work on.
            _data = New DataLayer.DataFunctions(WebAppSettings.ConnectionString)
            _BillingAddress = New Contacts.Address
        End Sub

        ''' <summary>
        ''' Generates a new OrderID for this order if it's needed.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GenerateNewID() As Boolean
            ' Creates the order row: it resets the billing address, salt and order time, inserts
            ' the current field values, and on success adopts the returned ID and initialises the
            ' child collections.
            Dim newOrderID As Integer = -1

            _BillingAddress = New Contacts.Address()
            _Salt = Guid.NewGuid().ToString()
            _TimeOfOrder = DateTime.UtcNow()

            ' Order_Save returns the new row's ID; a negative value is treated as failure, leaving
            ' _ID at -1 and the arrays untouched.
            newOrderID = _data.Order_Save(_AffiliateID, _BillingAddress.ToXml(), _CompletedOrderID, _DownloadKey, _GrandTotal, _HandlingFee, _OrderDiscountsTotal, _PaymentStatus, _Salt, _ShippingDiscountsTotal, _ShippingTotal, _StatusCode, _SubTotal, _TaxTotal, _TimeOfOrder, _UserID, _UserName, _GiftWrapCharge, _Instructions, _ShippingStatus)

            If newOrderID < 0 Then
                newOrderID = -1
                Return False
            Else
                _ID = newOrderID
                ' Loading items and packages for the new ID replaces whatever was in memory with
                ' what the store holds for that ID.
                LoadItems(newOrderID)
                LoadPackages(newOrderID)
                ' ReDim to -1 yields zero-length arrays, so later loops and Length checks work
                ' without testing for Nothing.
                ReDim _Coupons(-1)
                ReDim _Notes(-1)
                ReDim _Payments(-1)
                Return True
            End If
        End Function

        ''' <summary>
        ''' Save recalculates all totals before writing, while SaveWithoutCalculate keeps the totals
        ''' exactly as currently set; both are reachable only within the assembly or from derived
        ''' classes.
        ''' </summary>
        Protected Friend Function Save() As Boolean
            Return UpdateOrder(True)
        End Function

        Protected Friend Function SaveWithoutCalculate() As Boolean
            Return UpdateOrder(False)
        End Function

        ''' <summary>
        ''' Order of work: optional Calculate, then each item row, then each package row, then the
        ''' order row; the returned flag is only the result of the final Order_Update.
        ''' </summary>
        Private Function UpdateOrder(ByVal calculateFirst As Boolean) As Boolean
            Dim returnVal As Boolean = False
            Dim a, b As Integer

            If calculateFirst Then
                Calculate()
            End If

            ' Restores a billing address if a caller set it to Nothing, since ToXml is called on
            ' it below.
            If _BillingAddress Is Nothing Then _BillingAddress = New Contacts.Address()

            If _Items IsNot Nothing Then
                For a = 0 To _Items.Length - 1
                    'Check qty
                    If _Items(a).Qty <= 0 Then
                        ' Lines with no quantity are removed by ID rather than updated; the
                        ' element stays in _Items until the items are reloaded.
                        OrderServices.OrderItems.Delete(_Items(a).ID, False)
                    Else
                        ' A positive ID means the item already has a row and is updated; otherwise
                        ' it is inserted as new.
                        If _Items(a).ID > 0 Then
                            OrderServices.OrderItems.Update(_Items(a))
                        Else
                            OrderServices.OrderItems.CreateNew(_Items(a))
                        End If
                    End If
                Next
            End If

            If _Packages IsNot Nothing Then
                For b = 0 To _Packages.Length - 1
                    ' Packages follow the same rule as items: a positive ID is updated, anything
                    ' else is created.
                    If _Packages(b).ID > 0 Then
                        ShippingServices.Packages.Update(_Packages(b))
                    Else
                        ShippingServices.Packages.CreateNew(_Packages(b))
                    End If
                Next
            End If

            returnVal = _data.Order_Update(_ID, _AffiliateID, _BillingAddress.ToXml(), _CompletedOrderID, _DownloadKey, _GrandTotal, _HandlingFee, _OrderDiscountsTotal, _PaymentStatus, _Salt, _ShippingDiscountsTotal, _ShippingTotal, _StatusCode, _SubTotal, _TaxTotal, _TimeOfOrder, _UserID, _UserName, _GiftWrapCharge, _Instructions, _ShippingStatus)

            Return (returnVal)
        End Function

        ''' <summary>
        ''' Expects the order row in table 0, coupons in table 2, notes in table 3 and payments in
        ''' table 4; items and packages come from their own queries, and a missing order row returns
        ''' False with the fields unchanged.
        ''' </summary>
        Protected Friend Function Load(ByVal newOrderID As String) As Boolean
            Dim ds As DataSet
            Dim returnValue As Boolean = False
            Dim xe As TorriTra.Encryption.TripleDesEncryption
            Dim s, b As String
            Dim a As Integer
            Dim cc As String
            Dim ex As Exception
            Dim err As Exception

            ' CInt throws on a non-numeric ID before anything is read, and that exception reaches
            ' the caller.
            ds = _data.Order_Load(CInt(newOrderID))

            If Not ds Is Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then

                With ds.Tables(0).Rows(0)
                    ' Only BillingAddress is null-checked, so the other columns must hold values
                    ' that convert to the field types; this block sits outside the Try, so a
                    ' conversion error propagates instead of being logged.
                    _ID = .Item("id")
                    _AffiliateID = .Item("AffiliateID")
                    _CompletedOrderID = .Item("CompletedOrderID")
                    _DownloadKey = .Item("DownloadKey")
                    _GrandTotal = .Item("GrandTotal")
                    _HandlingFee = .Item("HandlingFee")
                    _LastUpdated = .Item("LastUpdated")
                    _OrderDiscountsTotal = .Item("OrderDiscountsTotal")
                    _PaymentStatus = .Item("PaymentStatus")
                    _Salt = .Item("Salt")
                    _ShippingDiscountsTotal = .Item("ShippingDiscountsTotal")
                    _ShippingTotal = .Item("shippingtotal")
                    _StatusCode = .Item("statusCode")
                    _SubTotal = .Item("subtotal")
                    _TaxTotal = .Item("taxtotal")
                    _TimeOfOrder = .Item("TimeOfOrder")
                    _UserID = .Item("userID")
                    _UserName = .Item("username")
                    _GiftWrapCharge = .Item("GiftWrapCharge")
                    _Instructions = .Item("Instructions")
                    _ShippingStatus = CType(.Item("ShippingStatus"), OrderShippingStatus)
                    If Not .IsNull("BillingAddress") Then
                        _BillingAddress.FromXml(.Item("BillingAddress"))
                    End If
                End With

                ' Set before the child collections load; any exception in the Try below logs and
                ' turns the result to False, but the fields already assigned from the row remain.
                returnValue = True
                Try
                    LoadItems(CInt(newOrderID))
                    LoadPackages(CInt(newOrderID))

                    'coupons
                    If ds.Tables.Count > 2 Then
                        ' An empty coupon table gives a zero-length array because the upper bound
                        ' becomes -1.
                        ReDim _Coupons(ds.Tables(2).Rows.Count - 1)
                        For a = 0 To ds.Tables(2).Rows.Count - 1
                            _Coupons(a) = ds.Tables(2).Rows(a).Item("CouponCode")
                        Next
                    End If

                    'notes
                    If ds.Tables.Count > 3 Then
                        ReDim _Notes(ds.Tables(3).Rows.Count - 1)
                        For a = 0 To ds.Tables(3).Rows.Count - 1
                            _Notes(a) = New OrderNote
                            _Notes(a).AuditDateUTC = ds.Tables(3).Rows(a).Item("AuditDate")
                            _Notes(a).ID = ds.Tables(3).Rows(a).Item("ID")
                            _Notes(a).Note = ds.Tables(3).Rows(a).Item("Note")
                            _Notes(a).OrderID = ds.Tables(3).Rows(a).Item("OrderID")
                        Next
                    End If

                    'payments
                    If ds.Tables.Count > 4 Then

                        ReDim _Payments(ds.Tables(4).Rows.Count - 1)

                        ' The salt just read from the order row keys one decoder that is reused
                        ' for every payment row.
                        s = _Salt
                        xe = New TorriTra.Encryption.TripleDesEncryption(s)

                        For a = 0 To ds.Tables(4).Rows.Count - 1
                            _Payments(a) = New OrderPayment
                            _Payments(a).Amount = ds.Tables(4).Rows(a).Item("Amount")
                            _Payments(a).AuditDateUTC = ds.Tables(4).Rows(a).Item("AuditDate")
                            _Payments(a).CheckNumber = ds.Tables(4).Rows(a).Item("CheckNumber")
                            _Payments(a).CreditCardExpMonth = ds.Tables(4).Rows(a).Item("CreditCardExpMonth")
                            _Payments(a).CreditCardExpYear = ds.Tables(4).Rows(a).Item("CreditCardExpYear")
                            _Payments(a).CreditCardHolder = ds.Tables(4).Rows(a).Item("CreditCardHolder")
                            ' Defaults to an empty string, so a blank or undecodable stored value
                            ' leaves the number empty rather than copying the stored text.
                            _Payments(a).CreditCardNumber = ""

                            b = ""
                            cc = ds.Tables(4).Rows(a).Item("CreditCardNumber")
                            If cc.Trim.Length > 0 Then
                                'decode the cc #
                                Try
                                    ' A decode failure affects only this payment: the inner Catch
                                    ' leaves the number empty and the loop continues with the next
                                    ' row.
                                    b = xe.Decode(cc)
                                    _Payments(a).CreditCardNumber = b
                                Catch ex
                                End Try
                            End If
                            cc = Nothing
                            b = Nothing

                            _Payments(a).CreditCardType = ds.Tables(4).Rows(a).Item("CreditCardType")
                            _Payments(a).GiftCertificateNumber = ds.Tables(4).Rows(a).Item("GiftCertificateNumber")
                            _Payments(a).ID = ds.Tables(4).Rows(a).Item("ID")
                            _Payments(a).Note = ds.Tables(4).Rows(a).Item("Note")
                            _Payments(a).OrderID = ds.Tables(4).Rows(a).Item("OrderID")
                            _Payments(a).PaymentMethod = ds.Tables(4).Rows(a).Item("PaymentMethod")
                            _Payments(a).PaymentType = ds.Tables(4).Rows(a).Item("PaymentType")
                            _Payments(a).TransactionReferenceNumber = ds.Tables(4).Rows(a).Item("TransactionReferenceNumber")
                            _Payments(a).TransactionResponseCode = ds.Tables(4).Rows(a).Item("TransactionResponseCode")
                            _Payments(a).PurchaseOrderNumber = ds.Tables(4).Rows(a).Item("PurchaseOrderNumber")
                            ' A null flag leaves the OrderPayment default; a stored 1 means True
                            ' and any other value means False.
                            If Not ds.Tables(4).Rows(a).IsNull("AuthorizationOnly") Then
                                If ds.Tables(4).Rows(a).Item("AuthorizationOnly") = 1 Then
                                    _Payments(a).AuthorizationOnly = True
                                Else
                                    _Payments(a).AuthorizationOnly = False
                                End If
                            End If
                        Next

                        xe = Nothing
                        s = Nothing
                    End If
                Catch err
                    ' Written both to the event log and to trace output before the load is
                    ' reported as failed.
                    Call EventLog.LogEvent(err)
                    Trace.Write(err)
                    returnValue = False
                End Try

            End If

            Return returnValue
        End Function

        ''' <summary>
        ''' Rebuilds _Packages with one slot per link row; a package that GetPackageByID cannot find
        ''' leaves its slot Nothing, and a Nothing table keeps the previous array.
        ''' </summary>
        Private Sub LoadPackages(ByVal packageOrderID As Integer)
            Dim dt As DataTable
            Dim p As Shipping.Package
            Dim x As Integer

            dt = _data.OrderPackageCollection_GetCollectionForOrder(packageOrderID)

            If Not dt Is Nothing Then
                ' Zero rows produce a zero-length array through the -1 upper bound.
                ReDim _Packages(dt.Rows.Count - 1)
                For x = 0 To dt.Rows.Count - 1
                    p = ShippingServices.Packages.GetPackageByID(dt.Rows(x).Item("PackageID"))
                    If Not p Is Nothing Then
                        _Packages(x) = p
                    End If
                    p = Nothing
                Next
            End If

            dt = Nothing
        End Sub

        ''' <summary>
        ''' Rebuilds _Items from the item rows for the order, fetching each item by ID; a missing
        ''' item leaves Nothing in its slot and a Nothing table keeps the previous array.
        ''' </summary>
        Private Sub LoadItems(ByVal itemOrderID As Integer)
            Dim dt As DataTable
            Dim oi As OrderItem
            Dim x As Integer

            dt = _data.OrderItemCollection_GetCollectionForOrder(itemOrderID)

            If Not dt Is Nothing Then
                ReDim _Items(dt.Rows.Count - 1)
                For x = 0 To dt.Rows.Count - 1
                    oi = OrderServices.OrderItems.GetByID(dt.Rows(x).Item("ID"))
                    If Not oi Is Nothing Then
                        _Items(x) = oi
                    End If
                    oi = Nothing
                Next
            End If

            dt = Nothing
        End Sub

        ''' <summary>
        ''' Returns a new ArrayList of lines flagged NonShipping; it is empty when there are no
        ''' items.
        ''' </summary>
        Public Function GetNonShippingItems() As ArrayList
            Dim col As New ArrayList

            If _Items IsNot Nothing Then
                For Each oi As OrderItem In _Items
                    If oi.NonShipping Then col.Add(oi)
                Next
            End If

            Return (col)
        End Function

        ''' <summary>
        ''' The complement of GetNonShippingItems: lines that need shipping, in array order.
        ''' </summary>
        Public Function GetShippingItems() As ArrayList
            Dim col As New ArrayList

            If _Items IsNot Nothing Then
                For Each oi As OrderItem In _Items
                    If Not oi.NonShipping Then col.Add(oi)
                Next
            End If

            Return (col)
        End Function

        ''' <summary>
        ''' Returns the items that belong to a particular package.
        ''' </summary>
        ''' <param name="packageID"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetItemsForPackage(ByVal packageID As Integer) As ArrayList
            ' Matches PackageID exactly, so passing 0 returns items not yet assigned to any
            ' package; CleanUnusedPackages and MergePackages rely on this to count and move items.
            Dim col As New ArrayList

            If _Items IsNot Nothing Then
                For Each oi As OrderItem In _Items
                    If oi.PackageID = packageID Then col.Add(oi)
                Next
            End If

            Return (col)
        End Function

        ''' <summary>
        ''' Only shipping items without a package (PackageID below 1) are placed. Ship-separately
        ''' items get a new package each, and the rest join a shared package with the same source
        ''' address or a new one. The run then merges, removes empty packages and saves, which
        ''' recalculates totals.
        ''' </summary>
        Public Function GeneratePackages() As Boolean
            Dim retVal As Boolean = True
            Dim oi As OrderItem

            Try

                If _Items IsNot Nothing Then
                    For Each oi In _Items
                        If Not oi.NonShipping AndAlso oi.PackageID < 1 Then
                            If oi.ShipSeparately Then
                                'Goes in a package of its own.
                                oi.PackageID = GeneratePackageForItem(oi)
                            Else
                                'Otherwise can probably use an existing one
                                Dim tmpPackageID As Integer = GetValidPackageID(oi)
                                ' GetValidPackageID returns 0 when no shared package has a
                                ' matching source address, which sends the item to a new package.
                                If tmpPackageID > 0 Then
                                    oi.PackageID = tmpPackageID
                                Else
                                    oi.PackageID = GeneratePackageForItem(oi)
                                End If
                                tmpPackageID = Nothing
                            End If
                        End If
                    Next
                End If

                MergePackages()
                CleanUnusedPackages()
                ' Save runs Calculate, so a per-package handling fee reflects the package count
                ' left after merging and cleaning.
                Save()

            Catch e As Exception
                ' Any exception is logged and reported as False; packages created before the
                ' failure remain in the store.
                Call EventLog.LogEvent(e)
                retVal = False
            End Try

            Return retVal
        End Function

        ''' <summary>
        ''' Checks the current order for an existing package
        ''' that can be valid for the current item.
        ''' </summary>
        ''' <param name="shippingItem"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetValidPackageID(ByVal shippingItem As OrderItem) As Integer
            ' Compares only source addresses and skips single-item packages; the scan does not
            ' stop, so when several packages match, the last one in the array wins.
            Dim retVal As Integer = 0

            'Get the proper package to put items in
            If Me.Packages IsNot Nothing Then
                For Each p As Package In Me.Packages
                    If Not p.ForSingleItem _
                    AndAlso ContactServices.Addresses.AreAddressesEqual(p.SourceAddress, shippingItem.SourceAddress) Then
                        retVal = p.ID
                    End If
                Next
            End If

            Return (retVal)
        End Function

        ''' <summary>
        ''' This just creates a package and assigns it to the order.
        ''' </summary>
        ''' <param name="shippingItem"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GeneratePackageForItem(ByVal shippingItem As OrderItem) As Integer
            ' The new package takes the item's source address and, when packages exist, the first
            ' package's destination and shipping method; ForSingleItem follows the item's
            ' ShipSeparately flag.
            Dim pkg As Package
            Dim tmpPackageID As Integer = 0

            'Create new package
            pkg = New Package
            ContactServices.Addresses.Copy(shippingItem.SourceAddress, pkg.SourceAddress)

            If Me.Packages IsNot Nothing AndAlso Me.Packages.Length > 0 Then
                'Use data from the first package for the destination address
                'and shipping method name.
                ContactServices.Addresses.Copy(Me.Packages(0).DestinationAddress, pkg.DestinationAddress)
                pkg.ShippingType = Me.Packages(0).ShippingType
                pkg.ShippingServiceCode = Me.Packages(0).ShippingServiceCode
                pkg.ShippingMethodName = Me.Packages(0).ShippingMethodName
            End If
            pkg.ForSingleItem = shippingItem.ShipSeparately
            ' After adding, the package list is reloaded so later GetValidPackageID and
            ' MergePackages calls in the same run can see the new package; the returned value is
            ' the package's ID as it stands after AddPackageToOrder.
            ShippingServices.Packages.AddPackageToOrder(Me.ID, pkg)
            LoadPackages(Me.ID)
            tmpPackageID = pkg.ID
            pkg = Nothing

            Return (tmpPackageID)
        End Function

        ''' <summary>
        ''' Moves one item into its own package, taking the source address and shipping method from
        ''' the item's current package and the destination from setToAddress. It returns False when
        ''' no package ID comes back or the current package cannot be found.
        ''' </summary>
        Public Function SplitItemFromPackage(ByRef shippingItem As OrderItem, ByVal setToAddress As Contacts.Address) As Boolean
            Dim success As Boolean = True
            Dim newPackageID As Integer = 0

            'Kick it out into its own package
            newPackageID = GeneratePackageForItem(shippingItem)

            If newPackageID > 0 Then
                Dim newPackage As Package = ShippingServices.Packages.GetPackageByID(newPackageID)
                If newPackage IsNot Nothing Then
                    'Give new package the properties of its old package
                    Dim originalPackage As Package = ShippingServices.Packages.GetPackageByID(shippingItem.PackageID)
                    If originalPackage IsNot Nothing Then
                        ContactServices.Addresses.Copy(originalPackage.SourceAddress, newPackage.SourceAddress)

                        ContactServices.Addresses.Copy(setToAddress, newPackage.DestinationAddress)

                        newPackage.ShippingType = originalPackage.ShippingType
                        newPackage.ShippingServiceCode = originalPackage.ShippingServiceCode
                        newPackage.ShippingMethodName = originalPackage.ShippingMethodName
                        ShippingServices.Packages.Update(newPackage)

                        ' The item's new package ID is written to the caller's reference and
                        ' persisted at once, without a full order save.
                        shippingItem.PackageID = newPackage.ID
                        OrderServices.OrderItems.Update(shippingItem)
                    Else
                        success = False
                    End If
                    originalPackage = Nothing
                End If
            Else
                success = False
            End If

            Return (success)
        End Function

        ''' <summary>
        ''' Deletes from the store every package that no in-memory item points at, then reloads, so
        ''' items must already carry their final PackageID; the result is always True.
        ''' </summary>
        Public Function CleanUnusedPackages() As Boolean
            Dim success As Boolean = True

            If Me.Packages IsNot Nothing Then
                For Each pkg As Package In _Packages
                    'Check if there are no items in the package
                    If GetItemsForPackage(pkg.ID).Count < 1 Then
                        ShippingServices.Packages.Delete(pkg.ID)
                    End If
                Next
            End If

            LoadPackages(Me.ID)

            Return (success)
        End Function

        ''' <summary>
        ''' Moves items between shared packages with equal source and destination addresses, writes
        ''' all items, then removes emptied packages. Each ordered pair is visited, so for matching
        ''' packages 5, 7 and 9 all items end in 9, the last one.
        ''' </summary>
        Public Function MergePackages() As Boolean

            If Me.Packages IsNot Nothing Then
                For Each thisPkg As Package In _Packages
                    For Each thatPkg As Package In _Packages
                        'Check for pairs of equal mergable packages
                        '...compare the source and destination addresses
                        If Not (thisPkg.ForSingleItem) And Not (thatPkg.ForSingleItem) _
                        AndAlso ContactServices.Addresses.AreAddressesEqual(thatPkg.SourceAddress, _
                            thisPkg.SourceAddress) _
                            And ContactServices.Addresses.AreAddressesEqual(thatPkg.DestinationAddress, _
                                thisPkg.DestinationAddress) Then
                            ' merge packages together
                            For Each oi As OrderItem In GetItemsForPackage(thatPkg.ID)
                                oi.PackageID = thisPkg.ID

                            Next
                        End If
                    Next
                Next
            End If

            ' Item rows are written before cleaning because CleanUnusedPackages reloads packages
            ' from the store, and the moves above exist only in memory until written.
            If _Items IsNot Nothing Then
                For c As Integer = 0 To _Items.Length - 1
                    If _Items(c).ID > 0 Then
                        OrderServices.OrderItems.Update(_Items(c))
                    Else
                        OrderServices.OrderItems.CreateNew(_Items(c))
                    End If
                Next
            End If
            Return CleanUnusedPackages()

        End Function

        ''' <summary>
        ''' Sums the amounts of payment records that are requested gift-certificate payments; other
        ''' methods and types are ignored, and with no payments the total is 0.
        ''' </summary>
        Public Function GetRequestedGiftCertificateTotal() As Decimal
            Dim x As Integer
            Dim total As Decimal = 0

            If _Payments IsNot Nothing Then

                For x = 0 To _Payments.Length - 1
                    If _Payments(x).PaymentType = PaymentRecordType.Requested And _
                        _Payments(x).PaymentMethod = Interfaces.PaymentMethod.GiftCertificate Then
                        'sum
                        total = total + _Payments(x).Amount
                    End If
                Next

            End If

            Return (total)
        End Function

        ''' <summary>
        ''' Uses the stored GrandTotal, so Calculate must run first; e.g. a 100.00 total with 30.00
        ''' of requested certificates leaves 70.00.
        ''' </summary>
        Public Function GetRequestedRemainingTotal() As Decimal
            Return (Me.GrandTotal - Me.GetRequestedGiftCertificateTotal())
        End Function

        ''' <summary>
        ''' Sums credit-card payments flagged AuthorizationOnly, leaving out refund records.
        ''' </summary>
        Public Function PaymentTotalAuthorized() As Decimal
            Dim x As Integer
            Dim tt As Decimal = 0

            If _Payments IsNot Nothing Then
                For x = 0 To _Payments.Length - 1
                    If _Payments(x).AuthorizationOnly And Not _Payments(x).PaymentType = PaymentRecordType.Refund _
                    AndAlso _Payments(x).PaymentMethod = Interfaces.PaymentMethod.CreditCard Then
                        tt = tt + _Payments(x).Amount
                    End If
                Next
            End If

            Return (tt)
        End Function

        ''' <summary>
        ''' Sums every payment record of type Received, whatever its payment method.
        ''' </summary>
        Public Function PaymentTotalRecieved() As Decimal
            Dim x As Integer
            Dim tt As Decimal = 0

            If _Payments IsNot Nothing Then

                For x = 0 To _Payments.Length - 1
                    If _Payments(x).PaymentType = PaymentRecordType.Received Then
                        tt = tt + _Payments(x).Amount
                    End If
                Next

            End If

            Return (tt)
        End Function

        ''' <summary>
        ''' Sums every refund record, whatever its payment method; amounts are added as stored,
        ''' without sign changes.
        ''' </summary>
        Public Function PaymentTotalRefunded() As Decimal

            Dim x As Integer
            Dim tt As Decimal = 0

            If _Payments IsNot Nothing Then

                For x = 0 To _Payments.Length - 1
                    If _Payments(x).PaymentType = PaymentRecordType.Refund Then
                        tt = tt + _Payments(x).Amount
                    End If
                Next

            End If

            Return (tt)
        End Function

        ''' <summary>
        ''' Step order matters: discounts need the fresh subtotal, shipping discounts follow the
        ''' shipping sum, and tax comes last. E.g. subtotal 100 less discount 10 gives 90; with gift
        ''' wrap 5, handling 2, shipping 12 less 2 = 10 and tax 8, the grand total is 115.
        ''' </summary>
        Public Sub Calculate()
            CalculateSubTotal()
            SubtractOrderDiscounts()
            CalculateGiftWrapCharges()
            CalculateHandlingFees()
            CalculateShippingTotal()
            SubtractShippingDiscounts()
            CalculateTaxes()

            ' Discounts are absent here because they were already taken out of the subtotal and
            ' the shipping total.
            _GrandTotal = _SubTotal + _TaxTotal + _ShippingTotal + _HandlingFee + _GiftWrapCharge
            _GrandTotal = Math.Round(_GrandTotal, 2)
        End Sub

        ''' <summary>
        ''' Writes each line total back to its item as AdjustedSitePrice times Qty, e.g. 19.99 × 3 =
        ''' 59.97; only the sum is rounded.
        ''' </summary>
        Public Sub CalculateSubTotal()
            Dim x As Integer

            _SubTotal = 0
            If _Items IsNot Nothing Then
                For x = 0 To _Items.Length - 1
                    _Items(x).LineTotal = (_Items(x).AdjustedSitePrice * _Items(x).Qty)
                    _SubTotal = _SubTotal + _Items(x).LineTotal
                Next
            End If
            _SubTotal = Math.Round(_SubTotal, 2)
        End Sub

        ''' <summary>
        ''' Charges the configured per-unit gift-wrap fee for each unit of a gift-wrapped line, e.g.
        ''' 2.50 × Qty 2 = 5.00.
        ''' </summary>
        Public Sub CalculateGiftWrapCharges()
            Dim x As Integer
            _GiftWrapCharge = 0D
            If _Items IsNot Nothing Then
                For x = 0 To _Items.Length - 1
                    If _Items(x).GiftWrap Then
                        _GiftWrapCharge = _GiftWrapCharge + (WebAppSettings.GiftWrapCharge * _Items(x).Qty)
                    End If
                Next
            End If
            _GiftWrapCharge = Math.Round(_GiftWrapCharge, 2)
        End Sub

        ''' <summary>
        ''' PerItem multiplies the fee by every line's quantity, non-shipping lines included;
        ''' PerOrder charges it once even with no items; PerPackage multiplies it by the package
        ''' count, e.g. 1.50 × 3 = 4.50. Any other setting leaves the fee at 0.
        ''' </summary>
        Public Sub CalculateHandlingFees()
            Dim x As Integer

            _HandlingFee = 0
            Select Case WebAppSettings.HandlingFeeType
                Case Shipping.HandlingFeeType.PerItem
                    If _Items IsNot Nothing Then
                        For x = 0 To _Items.Length - 1
                            _HandlingFee = _HandlingFee + (WebAppSettings.HandlingFee * _Items(x).Qty)
                        Next
                    End If
                Case Shipping.HandlingFeeType.PerOrder
                    _HandlingFee = WebAppSettings.HandlingFee
                Case Shipping.HandlingFeeType.PerPackage
                    If _Packages IsNot Nothing Then
                        _HandlingFee = WebAppSettings.HandlingFee * _Packages.Length
                    End If
            End Select
            _HandlingFee = Math.Round(_HandlingFee, 2)
        End Sub

        ''' <summary>
        ''' Sums each package's stored ShippingCost; with no packages the total is 0.
        ''' </summary>
        Public Sub CalculateShippingTotal()
            Dim x As Integer

            _ShippingTotal = 0
            If _Packages IsNot Nothing Then
                For x = 0 To _Packages.Length - 1
                    _ShippingTotal = _ShippingTotal + _Packages(x).ShippingCost
                Next
            End If
            _ShippingTotal = Math.Round(_ShippingTotal, 2)
        End Sub

        ''' <summary>
        ''' TaxServices computes the tax first; the code below then scales it down by the share of
        ''' the pre-discount subtotal that was discounted.
        ''' </summary>
        Public Sub CalculateTaxes()
            Dim param As Decimal
            Dim ratio As Decimal
            Dim ua As UserAccount = MembershipServices.GetUserByID(Me.UserID)
            Dim o As Order = Me
            TaxServices.CalculateTaxForOrder(o, ua)
            'and adjust by the discount if one was applied.
            If _OrderDiscountsTotal > 0 Then
                'Find out what percent of the order was discount
                'and reduce the taxes.
                param = (_SubTotal + _OrderDiscountsTotal)
                ' The subtotal already has the discount removed, so adding it back gives the
                ' pre-discount base: subtotal 90 and discount 10 give a ratio of 0.1, and tax 9.00
                ' becomes 8.10. A discount that pushed the subtotal to 0 gives a ratio of 1 and no
                ' tax, and the base can never be 0 here.
                ratio = _OrderDiscountsTotal / param
                _TaxTotal = _TaxTotal - (_TaxTotal * ratio)
            End If
            _TaxTotal = Math.Round(_TaxTotal, 2)
        End Sub

        ''' <summary>
        ''' Only positive discounts apply, and the result is floored at zero, e.g. subtotal 40 with
        ''' discount 50 becomes 0.
        ''' </summary>
        Public Sub SubtractOrderDiscounts()
            If _OrderDiscountsTotal > 0 Then
                _SubTotal = _SubTotal - _OrderDiscountsTotal
                If _SubTotal < 0 Then _SubTotal = 0
                _SubTotal = Math.Round(_SubTotal, 2)
            End If
        End Sub

        ''' <summary>
        ''' Same rule as order discounts, applied to shipping: only a positive discount counts, and
        ''' the shipping total never drops below zero.
        ''' </summary>
        Public Sub SubtractShippingDiscounts()
            If _ShippingDiscountsTotal > 0 Then
                _ShippingTotal = _ShippingTotal - _ShippingDiscountsTotal
                If _ShippingTotal < 0 Then _ShippingTotal = 0
                _ShippingTotal = Math.Round(_ShippingTotal, 2)
            End If
        End Sub

        ''' <summary>
        ''' Given the current gift certificate payment data
        ''' process them so that our payment records are correct 
        ''' for what we will be charging them.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub CalculateGiftCertificateAmounts()
            ' Starts from the stored GrandTotal, so Calculate must run first. Requested
            ' certificate payments are filled in array order, each taking the lesser of the
            ' balance and its remaining amount. With a total of 80 and two 50 certificates, the
            ' first pays 50 and the second 30; any later ones pay 0.
            Dim amountRemaining As Decimal = _GrandTotal

            Dim Certificate As TorriTra.IXNOTRO.Core.Payment.GiftCertificate
            Dim Payment As OrderPayment
            Dim i As Integer

            If _Payments IsNot Nothing Then
                For i = 0 To _Payments.Length - 1
                    Payment = _Payments(i)

                    'Does the gift certificate really cover the balance?
                    If Payment.PaymentType = PaymentRecordType.Requested AndAlso _
                    Payment.PaymentMethod = Interfaces.PaymentMethod.GiftCertificate Then
                        'Yes, get the amount on the gift cert.
                        Certificate = PaymentServices.GiftCertificates.GetCertificate(Payment.GiftCertificateNumber)
                        If Certificate IsNot Nothing Then
                            If amountRemaining <= Certificate.AmountRemaining Then
                                'Cert amount is greater than the balance so 
                                'use the remaining balance. 
                                Payment.Amount = amountRemaining
                            Else
                                'Cert amount is less than the balance remaining so 
                                'update the payment to use all of the cert amount.
                                Payment.Amount = Certificate.AmountRemaining
                            End If
                            'Subtract the cert from the order amount
                            amountRemaining = amountRemaining - Payment.Amount
                            ' Each adjusted payment is persisted right away, independent of any
                            ' later order save.
                            OrderServices.OrderPayments.Update(_Payments(i))
                        Else
                            'Pay nothing with this cert as cert not found
                            Payment.Amount = 0
                            OrderServices.OrderPayments.Update(_Payments(i))
                        End If
                    End If

                    Payment = Nothing
                Next
            End If

        End Sub

        ''' <summary>
        ''' True when at least one line is not flagged NonShipping, even if that line's quantity is
        ''' zero, because lines rather than units are counted.
        ''' </summary>
        Public ReadOnly Property HasShippingItems() As Boolean
            Get
                If GetShippingItemCount() > 0 Then
                    Return (True)
                End If
                Return (False)
            End Get
        End Property

        Private Function GetShippingItemCount() As Integer
            Dim itemCount As Integer = 0

            If _Items IsNot Nothing Then
                For c As Integer = 0 To _Items.Length - 1
                    If Not (_Items(c).NonShipping) Then itemCount += 1
                Next
            End If

            Return (itemCount)
        End Function


    End Class

End Namespace
