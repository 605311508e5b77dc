' Checks whether an order is ready for checkout in one pass and reports the result as flags on an
' OrderPipelineResponse. Run applies discounts, makes sure a download key exists and rebuilds the
' packages. It then checks shipping, payment and billing in turn, setting a Required and a Ready
' flag for each. Along the way it updates the chosen payment's amount and saves the recalculated
' order, so a call changes stored data as well as the response. ReadyForCheckout is set only when
' every required part is ready.
Imports System


Namespace Pipelines
    Public NotInheritable Class CheckoutPipeline

        ''' <summary>
        ''' The private constructor means the class is used only through the shared Run.
        ''' </summary>
        Private Sub New()

        End Sub

        Public Overloads Shared Function Run(ByRef o As Orders.Order) As OrderPipelineResponse
            Dim r As New OrderPipelineResponse
            If o.ItemCount > 0 Then
                r.HasItems = True
                ' Discounts are applied before packages are generated and totals recalculated, so
                ' the later amounts include them.
                DiscountingServices.CalculateDiscountsForOrder(o)
            End If

            If o.DownloadKey.Trim.Length < 1 Then
                ' A key is assigned only when blank, so an existing key is kept on later runs.
                o.DownloadKey = System.Guid.NewGuid().ToString
            End If

            ' Packages must be regenerated before the shipping checks, which read each package's
            ' address and method.
            o.GeneratePackages()


            '------------------
            ' --- PACKAGES ---
            '------------------
            If o.HasShippingItems Then

                r.ShippingAddressRequired = True
                r.ShippingMethodRequired = True

                ' Are we also ready?
                If o.Packages.Length > 0 Then
                    ' If the order has shipping items but no packages, this block is skipped and
                    ' neither Ready flag is set.
                    Dim missingShippingAddress As Boolean
                    Dim missingShippingMethod As Boolean
                    missingShippingAddress = False
                    missingShippingMethod = False

                    Dim p As TorriTra.IXNOTRO.Core.Shipping.Package
                    For Each p In o.Packages
                        If p.DestinationAddress Is Nothing Then
                            missingShippingAddress = True
                        Else
                            If Not ContactServices.Addresses.Validate(p.DestinationAddress) Then
                                ' Invalid shipping address
                                missingShippingAddress = True
                            Else
                                ' The method is checked only for packages whose address is present
                                ' and valid.
                                If p.ShippingType = Shipping.ShippingMethodType2.None Then
                                    missingShippingMethod = True
                                End If
                            End If
                        End If
                    Next
                    If Not missingShippingAddress Then
                        r.ShippingAddressReady = True
                    End If
                    If Not missingShippingMethod Then
                        r.ShippingMethodReady = True
                    End If
                End If
            Else
                ' NO shipping items or address needed
                ' (e.g. all gift certificates and or download items)
                r.ShippingAddressRequired = False
                r.ShippingMethodRequired = False
                r.ShippingAddressReady = True
                r.ShippingMethodReady = True
            End If

            '------------------
            ' --- PAYMENTS ---
            '------------------
            If o.GrandTotal = 0 And WebAppSettings.AllowFreeOrders Then
                r.PaymentMethodRequired = False
                r.PaymentMethodReady = True
            Else
                r.PaymentMethodRequired = True

                ' Ends as the index of the last Charge payment not made by AmazonSimplePay. With
                ' payments [Charge card, Charge AmazonSimplePay, Charge card] it becomes 2.
                Dim ix As Integer = -1
                If o.Payments IsNot Nothing Then
                    Dim ptemp As TorriTra.IXNOTRO.Core.Orders.OrderPayment
                    For ixTemp As Integer = 0 To o.Payments.Length - 1
                        ptemp = o.Payments(ixTemp)
                        If ptemp.PaymentType = Interfaces.PaymentRecordType.Charge And ptemp.PaymentMethod <> Interfaces.PaymentMethod.AmazonSimplePay Then
                            ix = ixTemp
                        End If
                        ptemp = Nothing
                    Next
                    If ix >= 0 Then
                        ' That payment is set to the remaining requested total and stored; the
                        ' payment method counts as ready only if the update succeeds.
                        o.Payments(ix).Amount = o.GetRequestedRemainingTotal()
                        If OrderServices.OrderPayments.Update(o.Payments(ix)) Then
                            r.PaymentMethodReady = True
                        End If
                    End If
                End If
            End If


            '------------------
            ' --- BILLING ---
            r.BillingAddressRequired = True
            If ContactServices.Addresses.Validate(o.BillingAddress) Then
                r.BillingAddressReady = True
            End If

            ' The order is recalculated and saved after the payment and billing checks, so the
            ' stored order matches the state just checked.
            o.Calculate()
            OrderServices.SaveOrder(o)


            '--------------------------------
            ' --- Are we complete yet ?? ---
            If r.BillingAddressReady And r.HasItems _
            And (Not r.PaymentMethodRequired Or (r.PaymentMethodRequired And r.PaymentMethodReady)) _
            And (Not r.ShippingAddressRequired Or (r.ShippingAddressRequired And r.ShippingAddressReady)) _
            And (Not r.ShippingMethodRequired Or (r.ShippingMethodRequired And r.ShippingMethodReady)) Then
                ' Each (Not Required Or Ready) term lets an optional part never block checkout.
                ' For example, a zero-total order with AllowFreeOrders passes the payment term
                ' even with no payment.
                r.ReadyForCheckout = True
            End If
            Return r
        End Function


    End Class
End Namespace
