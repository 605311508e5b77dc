Imports System.Web.Mail

''' <summary>
''' Provides utility mail features
''' </summary>
Public Class MailServices

#Region " Constructors "

    ''' <summary>
    ''' The constructor is private so the class cannot be instantiated; every member is Shared and
    ''' is called through the type name.
    ''' </summary>
    Private Sub New()
    End Sub

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Sends the given email message
    ''' </summary>
    Public Shared Function SendMail(ByVal m As System.Web.Mail.MailMessage) As Boolean
        ' Sets the SMTP server from WebAppSettings, optionally attaches credentials to the
        ' message, and sends it. Any exception is written to the trace and turned into a False
        ' result, so callers learn only whether the send worked, not why it failed.
        Dim success As Boolean = False
        Try
            Dim serverAddress As String = ""
            serverAddress = WebAppSettings.MailServer
            ' A configured server name of two characters or fewer counts as unset. For example, ""
            ' or "mx" both fall back to the local SMTP service, while "mail" is used as given.
            If serverAddress.Length > 2 Then
                ' SmtpMail.SmtpServer is a static, process-wide property, so it is reassigned on
                ' every call, and the value applies to whatever send happens next in the process.
                SmtpMail.SmtpServer = serverAddress
            Else
                SmtpMail.SmtpServer = "localhost"
            End If
            ' These three CDO configuration fields switch the underlying CDO transport to basic
            ' SMTP authentication with the configured user name and password. They are added to
            ' this message object only, so the caller's message carries them afterwards.
            If WebAppSettings.MailServerUseAuthentication Then
                m.Fields.Add("http://schemas.microsoft.com/cdo/configuration/smtpauthenticate", "1")
                m.Fields.Add("http://schemas.microsoft.com/cdo/configuration/sendusername", WebAppSettings.MailServerUsername)
                m.Fields.Add("http://schemas.microsoft.com/cdo/configuration/sendpassword", WebAppSettings.MailServerPassword)
            End If
            SmtpMail.Send(m)
            ' Reached only when SmtpMail.Send returned without throwing.
            success = True
        Catch ex As Exception
            success = False
            ' Only the exception message goes to the trace listeners; the stack trace and any
            ' inner exception are dropped.
            System.Diagnostics.Trace.Write(ex.Message)
        End Try
        Return success
    End Function

    ''' <summary>
    ''' Convenience overload that passes an empty address, which the main overload treats as a
    ''' request to send to the order's user name.
    ''' </summary>
    Public Shared Function EmailOrder(ByRef o As Orders.Order, ByVal mailType As Orders.OrderEmailType) As Boolean
        Return EmailOrder(o, mailType, "")
    End Function

    ''' <summary>
    ''' Builds the order email by string substitution. It picks the sender, subject and templates
    ''' for the mail type and expands the item template once per order item. It then fills the
    ''' [[...]] tokens in body and subject, converts line breaks for plain-text mail, and returns
    ''' the result of SendMail.
    ''' </summary>
    Public Shared Function EmailOrder(ByRef o As Orders.Order, ByVal mailType As Orders.OrderEmailType, ByVal toEmailAddress As String) As Boolean
        Dim success As Boolean = False
        Dim m As New System.Web.Mail.MailMessage
        ' An override address must be longer than three characters. Anything shorter, including
        ' the empty string from the two-argument overload, sends to o.UserName, so user names are
        ' expected to be usable email addresses.
        If toEmailAddress.Length > 3 Then
            m.To = toEmailAddress
        Else
            m.To = o.UserName
        End If

        Dim adminLink As String
        Dim s As Text.StringBuilder
        Dim from As String = ""
        Dim subject As String = ""
        ' Holds the sender, subject and body template chosen for the mail type; the tokens in body
        ' and subject are then replaced one by one with order values further down.
        Dim body As String = ""
        ' itemsHTML is the per-item template that is copied once for each line item, and
        ' downloadsHTML is the block that replaces [[downloadinfo]] when the order has
        ' downloadable files.
        Dim itemsHTML As String = ""
        Dim logoURL As String = ""
        Dim downloadsHTML As String = ""

        'set up the message based on the type that came in
        Select Case mailType
            ' Each mail type reads its own sender, subject, body, item and download templates, and
            ' its own HTML flag. The body format chosen here later decides whether field values
            ' are HTML-encoded and whether <br> becomes a carriage return.
            Case Orders.OrderEmailType.OrderReceipt
                from = WebAppSettings.OrderReceiptFrom
                subject = WebAppSettings.OrderReceiptSubject
                body = ContentServices.Policies.GetDescriptionOnlyByType(Content.PolicyTypes.EmailReceiptBody)
                itemsHTML = ContentServices.Policies.GetDescriptionOnlyByType(Content.PolicyTypes.EmailReceiptItems)
                downloadsHTML = ContentServices.Policies.GetDescriptionOnlyByType(Content.PolicyTypes.EmailReceiptDownload)
                If WebAppSettings.OrderReceiptInHTML Then
                    m.BodyFormat = MailFormat.Html
                Else
                    m.BodyFormat = MailFormat.Text
                End If
            Case Orders.OrderEmailType.OrderStatusUpdate
                from = WebAppSettings.OrderUpdateFrom
                subject = WebAppSettings.OrderUpdateSubject
                body = ContentServices.Policies.GetDescriptionOnlyByType(Content.PolicyTypes.EmailUpdateBody)
                itemsHTML = ContentServices.Policies.GetDescriptionOnlyByType(Content.PolicyTypes.EmailUpdateItems)
                downloadsHTML = ContentServices.Policies.GetDescriptionOnlyByType(Content.PolicyTypes.EmailUpdateDownload)
                If WebAppSettings.OrderUpdateInHTML Then
                    m.BodyFormat = MailFormat.Html
                Else
                    m.BodyFormat = MailFormat.Text
                End If
            Case Orders.OrderEmailType.AdminOrderReceipt
                from = WebAppSettings.AdminOrderReceiptFrom
                subject = WebAppSettings.AdminOrderReceiptSubject
                body = ContentServices.Policies.GetDescriptionOnlyByType(Content.PolicyTypes.EmailAdminReceiptBody)
                itemsHTML = ContentServices.Policies.GetDescriptionOnlyByType(Content.PolicyTypes.EmailAdminReceiptItems)
                downloadsHTML = ContentServices.Policies.GetDescriptionOnlyByType(Content.PolicyTypes.EmailAdminReceiptDownload)
                If WebAppSettings.AdminOrderReceiptInHtml Then
                    m.BodyFormat = MailFormat.Html
                Else
                    m.BodyFormat = MailFormat.Text
                End If
            ' Any mail type not listed above is sent exactly like OrderStatusUpdate, with the
            ' update sender, subject, templates and HTML flag.
            Case Else
                from = WebAppSettings.OrderUpdateFrom
                subject = WebAppSettings.OrderUpdateSubject
                body = ContentServices.Policies.GetDescriptionOnlyByType(Content.PolicyTypes.EmailUpdateBody)
                itemsHTML = ContentServices.Policies.GetDescriptionOnlyByType(Content.PolicyTypes.EmailUpdateItems)
                downloadsHTML = ContentServices.Policies.GetDescriptionOnlyByType(Content.PolicyTypes.EmailUpdateDownload)
                If WebAppSettings.OrderUpdateInHTML Then
                    m.BodyFormat = MailFormat.Html
                Else
                    m.BodyFormat = MailFormat.Text
                End If
        End Select

        'CREATE LINE ITEMS
        s = New Text.StringBuilder
        ' Each item gets a fresh copy of the items template, so a template holding one table row
        ' yields one row per item, concatenated in the order of o.Items. An order with no items
        ' makes [[items]] empty text.
        For Each li As Orders.OrderItem In o.Items
            Dim thisItemHTML As String = itemsHTML
            ' Item name and attribute text are inserted as they are, without EncodeForBody.
            thisItemHTML = thisItemHTML.Replace("[[item_name]]", li.DisplayName)
            thisItemHTML = thisItemHTML.Replace("[[item_attributes]]", li.DisplayDescription)
            thisItemHTML = thisItemHTML.Replace("[[item_status]]", OrderServices.TranslateOrderItemCodesToFriendlyName(li))
            ' Tracking tokens are filled only for shipping items whose package lookup returns an
            ' object. A blank or whitespace-only tracking number fills both tokens with empty
            ' text.
            If li.NonShipping <> True Then
                Dim p As Shipping.Package = ShippingServices.Packages.GetPackageByID(li.PackageID)
                If Not p Is Nothing Then
                    If p.TrackingNumber.Trim.Length > 0 Then
                        thisItemHTML = thisItemHTML.Replace("[[item_trackingnumber]]", p.TrackingNumber)
                        ' The tracking link is built from both the tracking number and the
                        ' package's shipping type, so its format is decided by
                        ' ShippingServices.GenerateTrackingLink.
                        thisItemHTML = thisItemHTML.Replace("[[item_trackinglink]]", ShippingServices.GenerateTrackingLink(p.TrackingNumber, p.ShippingType))
                    Else
                        thisItemHTML = thisItemHTML.Replace("[[item_trackingnumber]]", "")
                        thisItemHTML = thisItemHTML.Replace("[[item_trackinglink]]", "")
                    End If
                End If
                p = Nothing
            End If
            ' "{0:c}" formats with the current thread culture's currency symbol and decimals, so
            ' 12.5 shows as $12.50 under en-US but differently under another server culture.
            thisItemHTML = thisItemHTML.Replace("[[item_price]]", String.Format("{0:c}", li.AdjustedSitePrice))
            thisItemHTML = thisItemHTML.Replace("[[item_listprice]]", String.Format("{0:c}", li.OriginalBasePrice))

            thisItemHTML = thisItemHTML.Replace("[[item_cost]]", String.Format("{0:c}", li.SiteCost))
            ' Quantities are passed to Replace without any format string, so they appear in their
            ' default text form.
            thisItemHTML = thisItemHTML.Replace("[[item_qty]]", li.Qty)
            thisItemHTML = thisItemHTML.Replace("[[item_sku]]", OrderServices.OrderItems.GetDisplaySKUForItem(li))
            ' The line total comes straight from the item; this method does not compute it from
            ' price and quantity.
            thisItemHTML = thisItemHTML.Replace("[[item_linetotal]]", String.Format("{0:c}", li.LineTotal))
            thisItemHTML = thisItemHTML.Replace("[[item_qtyshipped]]", li.QtyShipped)
            thisItemHTML = thisItemHTML.Replace("[[item_qtyreturned]]", li.QtyReturned)
            s.Append(thisItemHTML)
            thisItemHTML = Nothing
        Next
        'download keys
        If o.DownloadKey.Trim.Length > 0 Then
            ' The download block is inserted only when the download key is non-blank after
            ' trimming and at least one file row exists for that key; in every other case the
            ' placeholder is removed.
            If CatalogServices.Files.GetFilesForDownloadKey(o.DownloadKey).Rows.Count > 0 Then
                ' This is inserted before the later token passes, so the downloads template may
                ' itself use tokens such as [[downloadlink]] or [[downloadkey]], which are filled
                ' further down.
                body = body.Replace("[[downloadinfo]]", downloadsHTML)
            Else
                body = body.Replace("[[downloadinfo]]", "")
            End If
        Else
            body = body.Replace("[[downloadinfo]]", "")
        End If
        'assign the formatted items
        body = body.Replace("[[items]]", s.ToString)
        ''assign the URLs
        body = body.Replace("[[loginpage]]", WebAppSettings.SiteStandardRoot & "login.aspx")
        ' [[items]] was expanded just above, so item rows may also contain order-level tokens such
        ' as [[ordernumber]]. Every replacement from here on applies to the whole body, item rows
        ' included.
        body = body.Replace("[[homepage]]", WebAppSettings.SiteStandardRoot)
        ' The logo URL is the site root followed by the relative path from ImageHelper, which
        ' gives an absolute link a mail client can load.
        logoURL = WebAppSettings.SiteStandardRoot & ImageHelper.GetLogoImageURL
        body = body.Replace("[[logo]]", logoURL)

        'admin link
        body = body.Replace("[[timestamp]]", Now())
        ' The admin link uses the internal order ID, while [[ordernumber]] shows CompletedOrderID.
        adminLink = WebAppSettings.CheckoutRoot & "BVAdmin/orders_details.aspx?id=" & o.ID
        body = body.Replace("[[adminlink]]", adminLink)
        body = body.Replace("[[ordernumber]]", o.CompletedOrderID)
        body = body.Replace("[[timeoforder]]", o.TimeOfOrder)
        ' The status text merges the order, payment and shipping status codes into one friendly
        ' name.
        body = body.Replace("[[status]]", OrderServices.TranslateOrderCodesToFriendlyName(o.StatusCode, o.PaymentStatus, o.ShippingStatus))
        body = body.Replace("[[paymentstatus]]", OrderServices.TranslatePaymentStatusCodeToString(o.PaymentStatus))
        body = body.Replace("[[downloadkey]]", o.DownloadKey)
        body = body.Replace("[[downloadlink]]", WebAppSettings.SiteStandardRoot & "downloadfiles.aspx?key=" & o.DownloadKey)
        ' User name, coupons, instructions, payment reference numbers and individual address
        ' fields go through EncodeForBody. In HTML mail, characters such as < and & are escaped;
        ' in text mail they are inserted unchanged.
        body = body.Replace("[[username]]", EncodeForBody(o.UserName, m.BodyFormat))
        ' Coupon codes are joined with ", " and no trailing separator, so codes A and B give "A,
        ' B". An empty coupon array gives "none".
        If o.Coupons.Length > 0 Then
            Dim couponsAppliedToOrder As New Text.StringBuilder
            For i As Integer = 0 To o.Coupons.Length - 1
                couponsAppliedToOrder.Append(EncodeForBody(o.Coupons(i), m.BodyFormat))
                If i < o.Coupons.Length - 1 Then
                    couponsAppliedToOrder.Append(", ")
                End If
            Next
            body = body.Replace("[[coupons]]", couponsAppliedToOrder.ToString)
            couponsAppliedToOrder = Nothing
        Else
            body = body.Replace("[[coupons]]", "none")
        End If
        body = body.Replace("[[shippingtotal]]", String.Format("{0:c}", o.ShippingTotal))
        body = body.Replace("[[shippingdiscounts]]", String.Format("{0:c}", o.ShippingDiscountsTotal))
        body = body.Replace("[[handlingtotal]]", String.Format("{0:c}", o.HandlingFee))
        body = body.Replace("[[taxtotal]]", String.Format("{0:c}", o.TaxTotal))
        body = body.Replace("[[subtotal]]", String.Format("{0:c}", o.SubTotal))
        body = body.Replace("[[giftwraptotal]]", String.Format("{0:c}", o.GiftWrapCharge))
        body = body.Replace("[[orderdiscounts]]", String.Format("{0:c}", o.OrderDiscountsTotal))
        body = body.Replace("[[grandtotal]]", String.Format("{0:c}", o.GrandTotal))
        ' Only an exactly empty string counts as no instructions; whitespace-only instructions are
        ' encoded and inserted as they are.
        If o.Instructions = "" Then
            body = body.Replace("[[specialinstructions]]", "none")
        Else
            body = body.Replace("[[specialinstructions]]", EncodeForBody(o.Instructions, m.BodyFormat))
        End If

        ' Only records whose PaymentType is Payment are listed. If the array is non-empty but
        ' every record is skipped, the token becomes empty text rather than "none".
        If o.Payments.Length > 0 Then
            Dim paymentMethods As New System.Text.StringBuilder
            For x As Integer = 0 To o.Payments.Length - 1
                'display the payment method
                'if there is more than one payment, we need to display them all
                If o.Payments(x).PaymentType = Interfaces.PaymentRecordType.Payment Then
                    ' Each listed payment becomes "<br>", a method label with any reference
                    ' number, the amount, and a closing "<br>". A method that no case matches
                    ' contributes only the amount and the closing "<br>".
                    Select Case o.Payments(x).PaymentMethod
                        Case Interfaces.PaymentMethod.Cash
                            paymentMethods.Append("<br>Cash ")
                        Case Interfaces.PaymentMethod.Check
                            paymentMethods.Append("<br>Check " & EncodeForBody(o.Payments(x).CheckNumber, m.BodyFormat) & " ")
                        Case Interfaces.PaymentMethod.CreditCard
                            Select Case o.Payments(x).CreditCardType
                                Case Interfaces.CreditCardType.Amex
                                    paymentMethods.Append("<br>Amex ")
                                Case Interfaces.CreditCardType.DinersClub
                                    paymentMethods.Append("<br>Diner's Club ")
                                Case Interfaces.CreditCardType.Discover
                                    paymentMethods.Append("<br>Discover ")
                                Case Interfaces.CreditCardType.JCB
                                    paymentMethods.Append("<br>JCB ")
                                Case Interfaces.CreditCardType.Mastercard
                                    paymentMethods.Append("<br>Mastercard ")
                                Case Interfaces.CreditCardType.Visa
                                    paymentMethods.Append("<br>Visa ")
                            End Select
                            ' A card number longer than 14 characters shows a dash and its last
                            ' four characters, so a 16-digit number renders as "-" plus its final
                            ' four digits. Shorter values show no digits at all.
                            If o.Payments(x).CreditCardNumber.Length > 14 Then
                                paymentMethods.Append("-" & o.Payments(x).CreditCardNumber.Substring(o.Payments(x).CreditCardNumber.Length - 4, 4) & " ")
                            Else : paymentMethods.Append("")
                            End If
                        Case Interfaces.PaymentMethod.GiftCertificate
                            paymentMethods.Append("<br>Gift Cert. " & EncodeForBody(o.Payments(x).GiftCertificateNumber, m.BodyFormat) & " ")
                        Case Interfaces.PaymentMethod.Other
                            paymentMethods.Append("<br>Other ")
                        Case Interfaces.PaymentMethod.PayPal
                            paymentMethods.Append("<br>PayPal ")
                        Case Interfaces.PaymentMethod.Phone
                            paymentMethods.Append("<br>Telephone ")
                        Case Interfaces.PaymentMethod.Fax
                            paymentMethods.Append("<br>Fax ")
                        Case Interfaces.PaymentMethod.Email
                            paymentMethods.Append("<br>Email ")
                        Case Interfaces.PaymentMethod.PurchaseOrder
                            paymentMethods.Append("<br>Purchase Order " & EncodeForBody(o.Payments(x).PurchaseOrderNumber, m.BodyFormat) & " ")
                    End Select
                    ' The amount uses the current culture's currency format, the same as the
                    ' totals above.
                    paymentMethods.Append(String.Format("{0:C}", o.Payments(x).Amount))
                    paymentMethods.Append("<br>")
                End If
            Next
            body = body.Replace("[[paymentmethod]]", paymentMethods.ToString)
            paymentMethods = Nothing
        Else
            body = body.Replace("[[paymentmethod]]", "none")
        End If

        'bill to
        body = body.Replace("[[billingaddress]]", ContactServices.Addresses.ToHtmlString(o.BillingAddress))
        ' [[billingaddress]] is the whole address from ToHtmlString, inserted without
        ' EncodeForBody. The separate billing tokens from here on are each encoded against the
        ' body format.
        body = body.Replace("[[billcity]]", EncodeForBody(o.BillingAddress.City, m.BodyFormat))
        body = body.Replace("[[billcompany]]", EncodeForBody(o.BillingAddress.CompanyName, m.BodyFormat))
        body = body.Replace("[[billcountry]]", EncodeForBody(o.BillingAddress.CountryName, m.BodyFormat))
        body = body.Replace("[[billfax]]", EncodeForBody(o.BillingAddress.FaxNumber, m.BodyFormat))
        body = body.Replace("[[billfirstname]]", EncodeForBody(o.BillingAddress.FirstName, m.BodyFormat))
        body = body.Replace("[[billlastname]]", EncodeForBody(o.BillingAddress.LastName, m.BodyFormat))
        body = body.Replace("[[billmiddleinitial]]", EncodeForBody(o.BillingAddress.MiddleInitial, m.BodyFormat))
        body = body.Replace("[[billphone]]", EncodeForBody(o.BillingAddress.PhoneNumber, m.BodyFormat))
        body = body.Replace("[[billzip]]", EncodeForBody(o.BillingAddress.PostalCode, m.BodyFormat))
        body = body.Replace("[[billstate]]", EncodeForBody(o.BillingAddress.StateName, m.BodyFormat))
        body = body.Replace("[[billaddress1]]", EncodeForBody(o.BillingAddress.StreetLine1, m.BodyFormat))
        body = body.Replace("[[billaddress2]]", EncodeForBody(o.BillingAddress.StreetLine2, m.BodyFormat))
        body = body.Replace("[[billwebsite]]", EncodeForBody(o.BillingAddress.WebSiteURL, m.BodyFormat))

        'shipping details, if any
        'ship to
        If o.HasShippingItems Then
            ' This requires o.Packages to hold at least one entry whenever HasShippingItems is
            ' true. Only the first package's shipping method and destination appear, even when the
            ' order has several packages.
            body = body.Replace("[[shipmethod]]", o.Packages(0).ShippingMethodName)
            body = body.Replace("[[shippingaddress]]", ContactServices.Addresses.ToHtmlString(o.Packages(0).DestinationAddress))
            ' These tokens begin with an upper-case "Ship". String.Replace is case-sensitive, so
            ' templates must use exactly this casing.
            body = body.Replace("[[Shipcity]]", EncodeForBody(o.Packages(0).DestinationAddress.City, m.BodyFormat))
            body = body.Replace("[[Shipcompany]]", EncodeForBody(o.Packages(0).DestinationAddress.CompanyName, m.BodyFormat))
            body = body.Replace("[[Shipcountry]]", EncodeForBody(o.Packages(0).DestinationAddress.CountryName, m.BodyFormat))
            body = body.Replace("[[Shipfax]]", EncodeForBody(o.Packages(0).DestinationAddress.FaxNumber, m.BodyFormat))
            body = body.Replace("[[Shipfirstname]]", EncodeForBody(o.Packages(0).DestinationAddress.FirstName, m.BodyFormat))
            body = body.Replace("[[Shiplastname]]", EncodeForBody(o.Packages(0).DestinationAddress.LastName, m.BodyFormat))
            body = body.Replace("[[Shipmiddleinitial]]", EncodeForBody(o.Packages(0).DestinationAddress.MiddleInitial, m.BodyFormat))
            body = body.Replace("[[Shipphone]]", EncodeForBody(o.Packages(0).DestinationAddress.PhoneNumber, m.BodyFormat))
            body = body.Replace("[[Shipzip]]", EncodeForBody(o.Packages(0).DestinationAddress.PostalCode, m.BodyFormat))
            body = body.Replace("[[Shipstate]]", EncodeForBody(o.Packages(0).DestinationAddress.StateName, m.BodyFormat))
            body = body.Replace("[[Shipaddress1]]", EncodeForBody(o.Packages(0).DestinationAddress.StreetLine1, m.BodyFormat))
            body = body.Replace("[[Shipaddress2]]", EncodeForBody(o.Packages(0).DestinationAddress.StreetLine2, m.BodyFormat))
            body = body.Replace("[[Shipwebsite]]", EncodeForBody(o.Packages(0).DestinationAddress.WebSiteURL, m.BodyFormat))
        Else
            ' Without shipping items, the method token is cleared and the address token becomes a
            ' non-breaking-space entity, so an HTML table cell is not left empty.
            body = body.Replace("[[shipmethod]]", "")
            body = body.Replace("[[shippingaddress]]", "&nbsp;")
        End If

        'assign the URLs
        subject = subject.Replace("[[loginpage]]", WebAppSettings.SiteStandardRoot & "login.aspx")
        ' The subject gets the same order values, but none of them is HTML-encoded, whatever the
        ' body format. Only the tokens replaced in this block are filled in the subject.
        subject = subject.Replace("[[homepage]]", WebAppSettings.SiteStandardRoot)
        ' Now() is converted to text implicitly, using the current culture's default date-time
        ' format.
        subject = subject.Replace("[[timestamp]]", Now())
        subject = subject.Replace("[[adminlink]]", WebAppSettings.CheckoutRoot & "BVAdmin/orders_details.aspx?id=" & o.ID)
        subject = subject.Replace("[[ordernumber]]", o.CompletedOrderID)
        subject = subject.Replace("[[timeoforder]]", o.TimeOfOrder)
        subject = subject.Replace("[[status]]", OrderServices.TranslateOrderCodesToFriendlyName(o.StatusCode, o.PaymentStatus, o.ShippingStatus))
        subject = subject.Replace("[[paymentstatus]]", OrderServices.TranslatePaymentStatusCodeToString(o.PaymentStatus))
        subject = subject.Replace("[[downloadkey]]", o.DownloadKey)
        subject = subject.Replace("[[downloadlink]]", WebAppSettings.SiteStandardRoot & "downloadfiles.aspx?key=" & o.DownloadKey)
        ' The user name goes into the subject raw, unlike the body, where it is passed through
        ' EncodeForBody.
        subject = subject.Replace("[[username]]", o.UserName)

        subject = subject.Replace("[[shippingtotal]]", String.Format("{0:c}", o.ShippingTotal))
        subject = subject.Replace("[[shippingdiscounts]]", String.Format("{0:c}", o.ShippingDiscountsTotal))
        subject = subject.Replace("[[handlingtotal]]", String.Format("{0:c}", o.HandlingFee))
        subject = subject.Replace("[[taxtotal]]", String.Format("{0:c}", o.TaxTotal))
        subject = subject.Replace("[[giftwraptotal]]", String.Format("{0:c}", o.GiftWrapCharge))
        subject = subject.Replace("[[subtotal]]", String.Format("{0:c}", o.SubTotal))
        subject = subject.Replace("[[orderdiscounts]]", String.Format("{0:c}", o.OrderDiscountsTotal))
        subject = subject.Replace("[[grandtotal]]", String.Format("{0:c}", o.GrandTotal))

        ' This runs after all substitutions, so in text mail every "<br>" from templates, item
        ' rows and payment lines becomes a carriage return. The match is exact and case-sensitive,
        ' so other spellings of the tag stay in place.
        If m.BodyFormat = Web.Mail.MailFormat.Text Then 'break line tags need to be changed
            body = body.Replace("<br>", ControlChars.Cr)
        End If

        'finally, assemble the message
        m.Body = body
        m.Subject = subject
        ' The From address is the one chosen for the mail type at the top of the method.
        m.From = from
        'you can log, or later, put in retry logic
        success = SendMail(m)
        m = Nothing
        ' This returns SendMail's result unchanged. An exception thrown while building the message
        ' is not caught in this method and reaches the caller.
        Return success
    End Function

    ''' <summary>
    ''' NOTE: THIS SHOULD BE RUN PRIOR TO SENDING THE ENTIRE ORDERS EMAIL
    ''' </summary>
    Public Shared Function SendDropShipperNotices(ByRef o As Orders.Order) As Boolean
        ' Collects the order's shipping items, groups their drop-ship address IDs per drop-ship
        ' mode, and sends one notice for each distinct ID and mode. The result is True when this
        ' finishes without an exception, even if some notices were skipped for lack of an address.
        Dim success As Boolean = False
        Try
            'all drop shipping items
            Dim dsitems As ArrayList = o.GetShippingItems
            ' With no shipping items, nothing is sent and the method still returns True.
            If dsitems.Count > 0 Then
                'just the "Drop Ship Dropship Mode" items. (which require a special processing) 
                Dim DropShipPrintDS As New Collections.Hashtable
                'just the "Drop Ship Manufacturer Mode" items (which require a special processing)
                Dim DropShipPrintMF As New Collections.Hashtable
                ' The hashtables act as sets keyed by DropShipAddressID. Three items for the same
                ' vendor add a single key, so that vendor gets one notice listing all three items.
                ' Items in any other drop-ship mode are ignored.
                For i As Integer = 0 To dsitems.Count - 1
                    Dim li As Orders.OrderItem = CType(dsitems(i), Orders.OrderItem)
                    ' The two tables are separate, so an ID used by both a manufacturer-mode item
                    ' and a vendor-mode item produces two notices, each looked up in its own
                    ' contact list.
                    If li.DropShipMode = Interfaces.DropShipMode.ManufacturerDropShipMode Then
                        If DropShipPrintMF.Contains(li.DropShipAddressID) = False Then
                            DropShipPrintMF.Add(li.DropShipAddressID, li.DropShipAddressID)
                        End If
                    ElseIf li.DropShipMode = Interfaces.DropShipMode.VendorDropShipMode Then
                        If DropShipPrintDS.Contains(li.DropShipAddressID) = False Then
                            DropShipPrintDS.Add(li.DropShipAddressID, li.DropShipAddressID)
                        End If
                    End If
                    li = Nothing
                Next
                'Send out notice once (for all items they drop shipper in question) for "Drop Ship Dropship Mode" item(s)
                Dim e As IDictionaryEnumerator = DropShipPrintDS.GetEnumerator
                ' Hashtable enumeration order is not defined, so notices within one mode go out in
                ' no particular order. All vendor notices are attempted before any manufacturer
                ' notice.
                Do While e.MoveNext
                    ' An exception from one notice ends this loop and skips every remaining
                    ' notice. It is then logged, and the method returns False.
                    SendSingleDropShipperNotice(o, CType(e.Value, Integer), DropShipperMailMode.Vendor)
                Loop
                e = Nothing

                'Send out notice once (for all items they drop shipper in question) for "Drop Ship Manufacturer Mode" item(s)
                e = DropShipPrintMF.GetEnumerator
                Do While e.MoveNext
                    SendSingleDropShipperNotice(o, CType(e.Value, Integer), DropShipperMailMode.Manufacturer)
                Loop
                e = Nothing
            End If
            dsitems = Nothing
            success = True
        Catch ex As Exception
            EventLog.LogEvent(ex)
            success = False
        End Try
        Return success
    End Function

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' The mode selects which contact list provides the recipient address. It also selects which
    ''' DropShipMode an item must have to be listed in the notice.
    ''' </summary>
    Private Enum DropShipperMailMode As Integer
        Vendor = 1
        Manufacturer = 2
    End Enum

    ''' <summary>
    ''' HTML-encodes the value only when the message is HTML; for text mail the value is returned
    ''' unchanged. Encoding therefore happens once, at insertion, against the message's chosen
    ''' format.
    ''' </summary>
    Private Shared Function EncodeForBody(ByVal value As String, ByVal format As MailFormat) As String
        If format = MailFormat.Html Then
            Return System.Web.HttpUtility.HtmlEncode(value)
        End If
        Return value
    End Function

    ''' <summary>
    ''' Finds the drop shipper's address and builds one message listing only this shipper's items in
    ''' the given mode, together with the order-level tokens. It sends the message through SendMail
    ''' and records an order note on success. It returns False without sending when no usable
    ''' address is found.
    ''' </summary>
    Private Shared Function SendSingleDropShipperNotice(ByRef o As Orders.Order, ByVal dropshipperID As Integer, ByVal mode As DropShipperMailMode) As Boolean
        Dim success As Boolean = False
        Dim dropshipperEmail As String = ""
        ' Manufacturer mode reads the manufacturer list and any other mode reads the vendor list.
        ' A missing contact leaves the address empty.
        If mode = DropShipperMailMode.Manufacturer Then
            Dim m As Contacts.Manufacturer
            m = ContactServices.Manufacturers.GetManufacturer(dropshipperID)
            If Not m Is Nothing Then
                dropshipperEmail = m.EmailAddress
            End If
            m = Nothing
        Else
            Dim v As Contacts.Vendor
            v = ContactServices.Vendors.GetVendor(dropshipperID)
            If Not v Is Nothing Then
                dropshipperEmail = v.EmailAddress
            End If
            v = Nothing
        End If
        ' The trimmed address must be longer than three characters. Otherwise no message is built,
        ' success stays False, and no note is written.
        If dropshipperEmail.Trim.Length > 3 Then
            Dim m As New System.Web.Mail.MailMessage
            m.To = dropshipperEmail
            Dim adminLink As String
            Dim from As String = ""
            Dim subject As String = ""
            Dim body As String = ""
            Dim itemsHTML As String = ""
            Dim logoURL As String = ""
            ' Sender, subject, templates and the HTML flag come from drop-shipper settings that
            ' are separate from those used for customer mail.
            from = WebAppSettings.EmailDropShipperFrom
            subject = WebAppSettings.EmailDropShipperSubject
            body = ContentServices.Policies.GetDescriptionOnlyByType(Content.PolicyTypes.EmailDropShipperBody)
            itemsHTML = ContentServices.Policies.GetDescriptionOnlyByType(Content.PolicyTypes.EmailDropShipperItems)
            If WebAppSettings.EmailDropShipperInHtml Then
                m.BodyFormat = MailFormat.Html
            Else
                m.BodyFormat = MailFormat.Text
            End If
            'create
            Dim s As New Text.StringBuilder

            Dim bFlag As Boolean = False
            ' bFlag marks the items that belong in this notice: the same DropShipAddressID and the
            ' DropShipMode that matches the mail mode. It is reset at the start of each item.
            For Each li As Orders.OrderItem In o.Items
                bFlag = False
                If li.DropShipAddressID = dropshipperID Then
                    If mode = DropShipperMailMode.Manufacturer Then
                        If li.DropShipMode = TorriTra.IXNOTRO.Interfaces.DropShipMode.ManufacturerDropShipMode Then
                            bFlag = True
                        End If
                    ElseIf mode = DropShipperMailMode.Vendor Then
                        If li.DropShipMode = TorriTra.IXNOTRO.Interfaces.DropShipMode.VendorDropShipMode Then
                            bFlag = True
                        End If
                    End If
                End If
                If bFlag = True Then
                    Dim thisItemHTML As String = itemsHTML
                    thisItemHTML = thisItemHTML.Replace("[[item_name]]", li.DisplayName)

                    ' Item Description is handled specially...
                    ' it was the quickest way to add DropShipper Only attributes.
                    Dim itemDescription As String = li.DisplayDescription
                    Try
                        ' Appends each product property that is hidden on the site but flagged for
                        ' drop shippers to this item's description, as "<br>Name: value".
                        Dim p As Catalog.Product = CatalogServices.Products.GetProductHeavy(li.ProductID, False)
                        Dim j As Integer
                        If Not (p Is Nothing) AndAlso Not (p.Properties Is Nothing) Then
                            For j = 0 To p.Properties.Length - 1
                                If p.Properties(j).DisplayOnSite = False And p.Properties(j).DisplayToDropShipper = True Then
                                    itemDescription &= "<br>" & p.Properties(j).DisplayName & ": "
                                    Select Case p.Properties(j).TypeCode
                                        Case Catalog.ProductPropertyType.CurrencyField
                                            ' Currency values are parsed as Double under the
                                            ' current culture and then formatted with the
                                            ' property's own culture, so a stored 9.5 with culture
                                            ' code en-US shows as $9.50.
                                            Dim cInfo As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CreateSpecificCulture(p.Properties(j).CultureCode)
                                            If Not (cInfo Is Nothing) Then
                                                itemDescription &= String.Format(cInfo, "{0:c}", Double.Parse(CatalogServices.Products.GetPropertyValue(p.ID, p.Properties(j).ID)))
                                            Else
                                                itemDescription &= String.Format("{0:c}", Double.Parse(CatalogServices.Products.GetPropertyValue(p.ID, p.Properties(j).ID)))
                                            End If
                                        Case Catalog.ProductPropertyType.DateField
                                            Dim d As DateTime
                                            ' Dates are parsed as en-US text, which is
                                            ' month-first, and are written in the current
                                            ' culture's short date format.
                                            d = DateTime.Parse(CatalogServices.Products.GetPropertyValue(p.ID, p.Properties(j).ID), System.Globalization.CultureInfo.CreateSpecificCulture("en-US"))
                                            itemDescription &= String.Format("{0:d}", d)
                                            d = Nothing
                                        Case Catalog.ProductPropertyType.MultipleChoiceField
                                            Dim dt As DataTable = CatalogServices.ProductProperties.GetChoices(p.Properties(j).ID)
                                            Dim sVal As String = ""
                                            Dim x As Integer
                                            ' Scans every choice row and keeps the name of the
                                            ' last row whose id equals the stored value;
                                            ' GetPropertyValue is called again for each row. If no
                                            ' row matches, nothing is appended after the label.
                                            For x = 0 To dt.Rows.Count - 1
                                                If dt.Rows(x)("id") = CatalogServices.Products.GetPropertyValue(p.ID, p.Properties(j).ID) Then
                                                    sVal = dt.Rows(x)("ChoiceName")
                                                End If
                                            Next
                                            itemDescription &= sVal
                                        Case Catalog.ProductPropertyType.TextField
                                            itemDescription &= CatalogServices.Products.GetPropertyValue(p.ID, p.Properties(j).ID)
                                        Case Else

                                    End Select
                                End If
                            Next
                        End If
                    Catch ex As Exception
                        ' A failure on any property, such as a parse error or an unknown culture
                        ' code, is logged and stops the remaining properties. Text already
                        ' appended stays in itemDescription, and the item is still listed.
                        EventLog.LogEvent(ex)
                    End Try

                    ' The description is inserted without EncodeForBody. In text mail, its "<br>"
                    ' separators later become carriage returns.
                    thisItemHTML = thisItemHTML.Replace("[[item_attributes]]", itemDescription)


                    'status
                    Dim allStatus As String = li.StatusName & "<br>"
                    Dim p2 As Shipping.Package
                    Dim i As Integer
                    ' If several packages share the item's PackageID, the last one wins. With no
                    ' match, p2 stays Nothing and the item's [[shippingaddress]] is removed.
                    For i = 0 To o.Packages.Length - 1
                        If o.Packages(i).ID = li.PackageID Then
                            p2 = o.Packages(i)
                        End If
                    Next
                    If Not p2 Is Nothing Then
                        ' The per-item ship-to is filled inside the item row. The later body-level
                        ' [[shippingaddress]] replacement therefore affects only tokens outside
                        ' the item rows.
                        thisItemHTML = thisItemHTML.Replace("[[shippingaddress]]", "<br> SHIP TO: <br>" & ContactServices.Addresses.ToHtmlString(p2.DestinationAddress))
                    Else
                        thisItemHTML = thisItemHTML.Replace("[[shippingaddress]]", "")
                    End If
                    ' The status shown is the item's StatusName followed by a <br>.
                    thisItemHTML = thisItemHTML.Replace("[[item_status]]", allStatus)
                    allStatus = Nothing
                    p2 = Nothing

                    thisItemHTML = thisItemHTML.Replace("[[item_price]]", String.Format("{0:c}", li.AdjustedSitePrice))
                    ' [[item_sitecost]] and [[item_cost]] both show SiteCost, and
                    ' [[item_siteprice]] shows SitePrice next to the adjusted [[item_price]].
                    thisItemHTML = thisItemHTML.Replace("[[item_sitecost]]", String.Format("{0:c}", li.SiteCost))
                    thisItemHTML = thisItemHTML.Replace("[[item_cost]]", String.Format("{0:c}", li.SiteCost))
                    thisItemHTML = thisItemHTML.Replace("[[item_siteprice]]", String.Format("{0:c}", li.SitePrice))
                    thisItemHTML = thisItemHTML.Replace("[[item_qty]]", li.Qty)
                    thisItemHTML = thisItemHTML.Replace("[[item_sku]]", OrderServices.OrderItems.GetDisplaySKUForItem(li))
                    thisItemHTML = thisItemHTML.Replace("[[item_linetotal]]", String.Format("{0:c}", li.LineTotal))
                    thisItemHTML = thisItemHTML.Replace("[[item_qtyshipped]]", li.QtyShipped)
                    thisItemHTML = thisItemHTML.Replace("[[item_qtyreturned]]", li.QtyReturned)

                    s.Append(thisItemHTML)
                    thisItemHTML = Nothing
                End If
                bFlag = False
            Next

            'assign the formatted items
            body = body.Replace("[[items]]", s.ToString)

            ' Item rows were inserted just above, so order-level tokens inside them are filled by
            ' the replacements below as well.
            body = body.Replace("[[loginpage]]", WebAppSettings.SiteStandardRoot & "login.aspx")
            body = body.Replace("[[homepage]]", WebAppSettings.SiteStandardRoot)
            logoURL = WebAppSettings.SiteStandardRoot & ImageHelper.GetLogoImageURL
            body = body.Replace("[[logo]]", logoURL)
            'admin link
            body = body.Replace("[[timestamp]]", Now())
            adminLink = WebAppSettings.CheckoutRoot & "BVAdmin/orders_details.aspx?id=" & o.ID
            body = body.Replace("[[adminlink]]", adminLink)
            body = body.Replace("[[ordernumber]]", o.CompletedOrderID)
            body = body.Replace("[[timeoforder]]", o.TimeOfOrder)
            ' Here the status is the order's own StatusName, not the combined friendly name used
            ' in customer emails.
            body = body.Replace("[[status]]", o.StatusName)
            body = body.Replace("[[paymentstatus]]", OrderServices.TranslatePaymentStatusCodeToString(o.PaymentStatus))
            body = body.Replace("[[downloadkey]]", o.DownloadKey)
            body = body.Replace("[[downloadlink]]", WebAppSettings.SiteStandardRoot & "downloadfiles.aspx?key=" & o.DownloadKey)
            body = body.Replace("[[username]]", EncodeForBody(o.UserName, m.BodyFormat))

            ' As in the customer email, only an exactly empty string becomes "none".
            If o.Instructions = "" Then
                body = body.Replace("[[specialinstructions]]", "none")
            Else
                body = body.Replace("[[specialinstructions]]", EncodeForBody(o.Instructions, m.BodyFormat))
            End If

            ' Coupons are joined the same way as in EmailOrder: ", " between codes and "none" when
            ' there are no coupons.
            If o.Coupons.Length > 0 Then
                Dim couponsAppliedToOrder As New Text.StringBuilder
                For i As Integer = 0 To o.Coupons.Length - 1
                    couponsAppliedToOrder.Append(EncodeForBody(o.Coupons(i), m.BodyFormat))
                    If i < o.Coupons.Length - 1 Then
                        couponsAppliedToOrder.Append(", ")
                    End If
                Next
                body = body.Replace("[[coupons]]", couponsAppliedToOrder.ToString)
                couponsAppliedToOrder = Nothing
            Else
                body = body.Replace("[[coupons]]", "none")
            End If

            body = body.Replace("[[shippingtotal]]", String.Format("{0:c}", o.ShippingTotal))
            body = body.Replace("[[shippingdiscounts]]", String.Format("{0:c}", o.ShippingDiscountsTotal))
            body = body.Replace("[[handlingtotal]]", String.Format("{0:c}", o.HandlingFee))
            body = body.Replace("[[taxtotal]]", String.Format("{0:c}", o.TaxTotal))
            body = body.Replace("[[subtotal]]", String.Format("{0:c}", o.SubTotal))
            body = body.Replace("[[giftwraptotal]]", String.Format("{0:c}", o.GiftWrapCharge))
            body = body.Replace("[[orderdiscounts]]", String.Format("{0:c}", o.OrderDiscountsTotal))
            body = body.Replace("[[grandtotal]]", String.Format("{0:c}", o.GrandTotal))


            ' Uses the same listing rules as the customer email: only Payment records are listed,
            ' card numbers longer than 14 characters show their last four characters, and amounts
            ' use the current culture's currency format.
            If o.Payments.Length > 0 Then
                Dim paymentMethods As New System.Text.StringBuilder
                For x As Integer = 0 To o.Payments.Length - 1
                    'display the payment method
                    'if there is more than one payment, we need to display them all
                    If o.Payments(x).PaymentType = Interfaces.PaymentRecordType.Payment Then
                        Select Case o.Payments(x).PaymentMethod
                            Case Interfaces.PaymentMethod.Cash
                                paymentMethods.Append("<br>Cash ")
                            Case Interfaces.PaymentMethod.Check
                                paymentMethods.Append("<br>Check " & EncodeForBody(o.Payments(x).CheckNumber, m.BodyFormat) & " ")
                            Case Interfaces.PaymentMethod.CreditCard
                                Select Case o.Payments(x).CreditCardType
                                    Case Interfaces.CreditCardType.Amex
                                        paymentMethods.Append("<br>Amex ")
                                    Case Interfaces.CreditCardType.DinersClub
                                        paymentMethods.Append("<br>Diner's Club ")
                                    Case Interfaces.CreditCardType.Discover
                                        paymentMethods.Append("<br>Discover ")
                                    Case Interfaces.CreditCardType.JCB
                                        paymentMethods.Append("<br>JCB ")
                                    Case Interfaces.CreditCardType.Mastercard
                                        paymentMethods.Append("<br>Mastercard ")
                                    Case Interfaces.CreditCardType.Visa
                                        paymentMethods.Append("<br>Visa ")
                                End Select
                                If o.Payments(x).CreditCardNumber.Length > 14 Then
                                    paymentMethods.Append("-" & o.Payments(x).CreditCardNumber.Substring(o.Payments(x).CreditCardNumber.Length - 4, 4) & " ")
                                Else : paymentMethods.Append("")
                                End If
                            Case Interfaces.PaymentMethod.GiftCertificate
                                paymentMethods.Append("<br>Gift Cert. " & EncodeForBody(o.Payments(x).GiftCertificateNumber, m.BodyFormat) & " ")
                            Case Interfaces.PaymentMethod.Other
                                paymentMethods.Append("<br>Other ")
                            Case Interfaces.PaymentMethod.PayPal
                                paymentMethods.Append("<br>PayPal ")
                            Case Interfaces.PaymentMethod.Phone
                                paymentMethods.Append("<br>Telephone ")
                            Case Interfaces.PaymentMethod.Fax
                                paymentMethods.Append("<br>Fax ")
                            Case Interfaces.PaymentMethod.Email
                                paymentMethods.Append("<br>Email ")
                            Case Interfaces.PaymentMethod.PurchaseOrder
                                paymentMethods.Append("<br>Purchase Order " & EncodeForBody(o.Payments(x).PurchaseOrderNumber, m.BodyFormat) & " ")
                        End Select
                        paymentMethods.Append(String.Format("{0:C}", o.Payments(x).Amount))
                        paymentMethods.Append("<br>")
                    End If
                Next
                body = body.Replace("[[paymentmethod]]", paymentMethods.ToString)
                paymentMethods = Nothing
            Else
                body = body.Replace("[[paymentmethod]]", "none")
            End If

            'bill to
            body = body.Replace("[[billingaddress]]", ContactServices.Addresses.ToHtmlString(o.BillingAddress))

            'shipping details, if any
            'ship to
            If o.HasShippingItems Then
                ' This has the same first-package precondition as the customer email. Only
                ' [[shipmethod]] and [[shippingaddress]] are filled at order level here.
                body = body.Replace("[[shipmethod]]", o.Packages(0).ShippingMethodName)
                body = body.Replace("[[shippingaddress]]", ContactServices.Addresses.ToHtmlString(o.Packages(0).DestinationAddress))
            Else
                body = body.Replace("[[shipmethod]]", "")
                body = body.Replace("[[shippingaddress]]", "&nbsp;")
            End If

            'assign the URLs
            subject = subject.Replace("[[loginpage]]", WebAppSettings.SiteStandardRoot & "login.aspx")
            subject = subject.Replace("[[homepage]]", WebAppSettings.SiteStandardRoot)
            subject = subject.Replace("[[timestamp]]", Now())

            ' Subject values are inserted without HTML encoding, whatever the body format.
            subject = subject.Replace("[[adminlink]]", WebAppSettings.CheckoutRoot & "BVAdmin/orders_details.aspx?id=" & o.ID)
            subject = subject.Replace("[[ordernumber]]", o.CompletedOrderID)
            subject = subject.Replace("[[timeoforder]]", o.TimeOfOrder)
            subject = subject.Replace("[[status]]", o.StatusName)
            subject = subject.Replace("[[downloadkey]]", o.DownloadKey)
            subject = subject.Replace("[[downloadlink]]", WebAppSettings.SiteStandardRoot & "downloadfiles.aspx?key=" & o.DownloadKey)
            subject = subject.Replace("[[username]]", o.UserName)

            subject = subject.Replace("[[shippingtotal]]", String.Format("{0:c}", o.ShippingTotal))
            subject = subject.Replace("[[shippingdiscounts]]", String.Format("{0:c}", o.ShippingDiscountsTotal))
            subject = subject.Replace("[[handlingtotal]]", String.Format("{0:c}", o.HandlingFee))
            subject = subject.Replace("[[taxtotal]]", String.Format("{0:c}", o.TaxTotal))
            subject = subject.Replace("[[giftwraptotal]]", String.Format("{0:c}", o.GiftWrapCharge))
            subject = subject.Replace("[[subtotal]]", String.Format("{0:c}", o.SubTotal))
            subject = subject.Replace("[[orderdiscounts]]", String.Format("{0:c}", o.OrderDiscountsTotal))
            subject = subject.Replace("[[grandtotal]]", String.Format("{0:c}", o.GrandTotal))

            ' Runs after every replacement, so item, property and payment "<br>" tags all become
            ' carriage returns in text mail.
            If m.BodyFormat = Web.Mail.MailFormat.Text Then 'break line tags need to be changed
                body = body.Replace("<br>", ControlChars.Cr)
            End If
            'finally, assemble the message
            m.Body = body
            m.Subject = subject
            m.From = from
            ' success reflects only SendMail's result. A failure while building the message is not
            ' caught here and reaches SendDropShipperNotices, which logs it.
            success = SendMail(m)
            m = Nothing
        End If
        ' The note is written only after a successful send. Its text and AuditDate each read
        ' DateTime.Now separately, and the text uses the current culture's date-time format.
        If success = True Then
            Dim n As New Orders.OrderNote
            n.OrderID = o.ID
            n.AuditDate = DateTime.Now
            n.Note = "Drop shipper were sent at " & DateTime.Now
            ' One note is created for each successful notice, so an order with two drop shippers
            ' gets two notes.
            OrderServices.OrderNotes.CreateNew(n)
            n = Nothing
        End If
        Return success
    End Function

#End Region

End Class
