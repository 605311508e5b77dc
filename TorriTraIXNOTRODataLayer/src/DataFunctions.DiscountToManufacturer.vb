' Wraps stored procedures for discounts, download keys, the event log, product file downloads,
' fraud-check lists, gift certificates, homepage blocks and their items, mailing lists,
' manufacturers and orders as typed methods on the partial DataFunctions class. Each method builds
' a fresh DataRequest that names a procedure, adds named parameters, sets Transactional to False
' and passes it to the shared _Helper. The helper's ExecuteNonQuery, ExecuteDataSet,
' ExecuteAndReadInteger or ExecuteAndReadString result then becomes a Boolean, a table, a data
' set, a new ID or a scalar. Simple lookups and deletes go through the class's DeleteByID,
' SelectByID, SelectByStringID, SelectDataSetByID and RunSelectProcedure helpers instead. Dates
' and decimals are sent as strings formatted through _Culture, so _Helper and _Culture must both
' be set before any of these methods run.
Partial Public Class DataFunctions : Implements IDisposable

#Region " Discount "
    ''' <summary>
    ''' Inserts a discount through ixnotro_Discount_i and returns the integer that the helper reads
    ''' from the NewID column of the procedure's result. newID starts at 0 and is replaced by
    ''' whatever the helper returns.
    ''' </summary>
    Public Function Discount_Save(ByVal startDate As Date, ByVal endDate As Date, ByVal applyTo As Integer, ByVal amountType As Integer, ByVal amount As Decimal, ByVal qualifyQty As Integer, ByVal qualifyTotal As Decimal, ByVal requiresCoupon As Boolean, ByVal couponCode As String, ByVal maxUsesPerCustomer As Integer, ByVal exclusiveOffer As Boolean, ByVal shipMethodID As Integer) As Integer
        Dim newID As Integer = 0
        Dim dr As New DataRequest

        With dr
            .Command = "ixnotro_Discount_i"
            .CommandType = CommandType.StoredProcedure
            ' The "s" format always uses the fixed pattern yyyy-MM-ddTHH:mm:ss, whatever _Culture
            ' is, so the procedure gets an unambiguous string. The time of day is kept, while
            ' fractional seconds and any offset or Kind are dropped.
            .AddParameter("@StartDate", startDate.ToString("s", _Culture.DateTimeFormat))
            .AddParameter("@EndDate", endDate.ToString("s", _Culture.DateTimeFormat))
            .AddParameter("@ApplyTo", applyTo)
            .AddParameter("@AmountType", amountType)
            ' "F" writes a fixed-point string using _Culture's decimal separator and
            ' NumberDecimalDigits. With two digits, 12.5 becomes "12.50". A culture with a comma
            ' separator would send "12,50".
            .AddParameter("@Amount", amount.ToString("F", _Culture.NumberFormat))
            .AddParameter("@QualifyQty", qualifyQty)
            .AddParameter("@QualifyTotal", qualifyTotal.ToString("F", _Culture.NumberFormat))
            ' The Boolean is turned into an explicit 1 or 0, so the procedure receives an integer
            ' flag. True maps to 1 and False maps to 0.
            If requiresCoupon = True Then
                .AddParameter("@RequiresCoupon", 1)
            Else
                .AddParameter("@RequiresCoupon", 0)
            End If
            ' The coupon code is sent whether or not requiresCoupon is True.
            .AddParameter("@CouponCode", couponCode)
            .AddParameter("@MaxUsesPerCustomer", maxUsesPerCustomer)
            ' Uses the same 1/0 mapping as @RequiresCoupon.
            If exclusiveOffer = True Then
                .AddParameter("@ExclusiveOffer", 1)
            Else
                .AddParameter("@ExclusiveOffer", 0)
            End If
            .AddParameter("@ShipMethodID", shipMethodID)
            .Transactional = False
            newID = _Helper.ExecuteAndReadInteger(dr, "NewID")
        End With

        Return newID
    End Function

    Public Function Discount_Delete(ByVal id As Integer) As Boolean
        Return DeleteByID(id, "ixnotro_Discount_d")
    End Function

    Public Function Discount_GetAll() As DataTable
        Return RunSelectProcedure("ixnotro_Discount_All_s")
    End Function

    ''' <summary>
    ''' Starts with an empty table named "Result". Callers therefore get an empty, non-null table
    ''' when the helper returns no data set or a set without tables. Only the first table of the
    ''' result is kept.
    ''' </summary>
    Public Function Discount_GetProducts(ByVal sID As Integer) As DataTable
        Dim dt As New DataTable("Result")
        Dim dr As New DataRequest()

        With dr
            .Command = "ixnotro_Discount_GetProducts_s"
            .CommandType = CommandType.StoredProcedure
            .AddParameter("@ID", sID)
            .Transactional = False
            Dim dsr As DataSet = _Helper.ExecuteDataSet(dr)
            If Not dsr Is Nothing Then
                If dsr.Tables.Count > 0 Then
                    dt = dsr.Tables(0)
                End If
            End If
        End With
        Return dt
    End Function

    ''' <summary>
    ''' Links a product, identified by a string ID, to a discount. Returns True when ExecuteNonQuery
    ''' reports at least one affected row, and False for a count of 0 or any negative count.
    ''' </summary>
    Public Function Discount_AddProduct(ByVal discountID As Integer, ByVal productID As String) As Boolean
        Try
            Dim dr As New DataRequest
            With dr
                .Command = "ixnotro_Discount_AddProduct_i"
                .CommandType = CommandType.StoredProcedure
                .AddParameter("@DiscountID", discountID)
                .AddParameter("@ProductID", productID)
                .Transactional = False
                If _Helper.ExecuteNonQuery(dr) > 0 Then
                    Return True
                Else
                    Return False
                End If
            End With
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Removes the discount/product link with the same rule as Discount_AddProduct. A pair that was
    ''' never linked yields a count of 0 and so False.
    ''' </summary>
    Public Function Discount_DelProduct(ByVal discountID As Integer, ByVal ProductID As String) As Boolean
        Try
            Dim dr As New DataRequest
            With dr
                .Command = "ixnotro_Discount_DeleteProduct_d"
                .CommandType = CommandType.StoredProcedure
                .AddParameter("@DiscountID", discountID)
                .AddParameter("@ProductID", ProductID)
                .Transactional = False
                If _Helper.ExecuteNonQuery(dr) > 0 Then
                    Return True
                Else
                    Return False
                End If
            End With
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns the CouponCodeCount value that ixnotro_OrderCouponUsedCount_s produces for this
    ''' coupon code and user ID. retVal starts at 0 and is replaced by the helper's result.
    ''' </summary>
    Public Function Discount_GetCouponUseageCount(ByVal couponCode As String, ByVal userID As Integer) As Integer
        Dim retVal As Integer = 0
        Dim dr As New DataRequest
        With dr
            .Command = "ixnotro_OrderCouponUsedCount_s"
            .CommandType = CommandType.StoredProcedure
            .AddParameter("@CouponCode", couponCode)
            .AddParameter("@UserID", userID)
            .Transactional = False
            retVal = _Helper.ExecuteAndReadInteger(dr, "CouponCodeCount")
        End With
        Return retVal
    End Function

#End Region

#Region " DownloadKey "

    ''' <summary>
    ''' Looks up the PaymentStatus integer tied to a download key. The method does not interpret the
    ''' meaning of the status values; it passes the number through.
    ''' </summary>
    Public Function DownloadKey_GetOrderPaymentStatus(ByVal key As String) As Integer
        Dim item As Integer = 0
        Dim dr As New DataRequest

        With dr
            .Command = "ixnotro_DownloadKey_GetPaymentStatus_s"
            .CommandType = CommandType.StoredProcedure
            .AddParameter("@Key", key)
            .Transactional = False
            item = _Helper.ExecuteAndReadInteger(dr, "PaymentStatus")
        End With

        Return item
    End Function

#End Region

#Region " EventLog "

    ''' <summary>
    ''' Writes one event row. Returns True only when exactly one affected row is reported. A count
    ''' of 0 returns False, and any other count, such as 2 or a negative value, falls through to the
    ''' final Return False.
    ''' </summary>
    Public Function LogEvent(ByVal timestamp As Date _
        , ByVal source As String _
        , ByVal message As String) As Boolean

        Dim dr As New DataRequest

        dr.Command = "ixnotro_EventLog_i"
        dr.CommandType = CommandType.StoredProcedure
        dr.Transactional = False

        ' The timestamp uses the same fixed "s" pattern as the discount dates, so stored event
        ' times sort as text in time order.
        dr.AddParameter("@EventTime", timestamp.ToString("s", _Culture.DateTimeFormat))
        dr.AddParameter("@Source", source)
        dr.AddParameter("@Message", message)

        Dim result As Integer = _Helper.ExecuteNonQuery(dr)

        If result = 0 Then
            Return False
        ElseIf result = 1 Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Returns all logged events through the shared RunSelectProcedure helper.
    ''' </summary>
    Public Function GetEvents() As DataTable
        Return RunSelectProcedure("ixnotro_EventLog_All_s")
    End Function

    Public Function DeleteEvent(ByVal id As Integer) As Boolean

        Return DeleteByID(id, "ixnotro_EventLog_d")

    End Function

    ''' <summary>
    ''' Returns True only when at least one row was removed. Clearing a log that is already empty
    ''' gives a count of 0 and therefore False, so False here can simply mean nothing was there.
    ''' </summary>
    Public Function ClearAllEvents() As Boolean
        Try
            Dim dr As New DataRequest
            With dr
                .Command = "ixnotro_EventLog_All_d"
                .CommandType = CommandType.StoredProcedure
                .Transactional = False
                If _Helper.ExecuteNonQuery(dr) > 0 Then
                    Return True
                Else
                    Return False
                End If
            End With
        Catch ex As Exception
            Throw ex
        End Try
    End Function

#End Region

#Region " Files "

    ''' <summary>
    ''' Product IDs are strings in this file, so this lookup uses SelectByStringID rather than
    ''' SelectByID.
    ''' </summary>
    Public Function Files_GetDownloadsForProduct(ByVal productID As String) As DataTable
        Dim products As DataTable = SelectByStringID(productID, "ixnotro_ProductFiles_ByProduct_s")
        Return products
    End Function

    ''' <summary>
    ''' fileID is supplied by the caller rather than generated. Success uses the exactly-one-row
    ''' rule: a count of 1 returns True, and 0, 2 or a negative count returns False.
    ''' </summary>
    Public Function Files_AddNewFileDownload(ByVal productID As String, ByVal fileID As String, ByVal availableminutes As Integer, ByVal maxdownloads As Integer, ByVal filename As String, ByVal title As String) As Boolean

        Dim dr As New DataRequest

        dr.Command = "ixnotro_ProductFiles_i"
        dr.CommandType = CommandType.StoredProcedure
        dr.Transactional = False

        dr.AddParameter("@FileID", fileID)
        dr.AddParameter("@ProductID", productID)
        dr.AddParameter("@AvailableMinutes", availableminutes)
        dr.AddParameter("@MaxDownloads", maxdownloads)
        dr.AddParameter("@FileName", filename)
        dr.AddParameter("@Title", title)
        Dim result As Integer = _Helper.ExecuteNonQuery(dr)

        If result = 0 Then
            Return False
        ElseIf result = 1 Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Returns True whenever ExecuteNonQuery comes back without an exception, including when no row
    ''' matched fileID. Callers only see failures that surface as exceptions.
    ''' </summary>
    Public Function Files_DeleteFile(ByVal fileID As String) As Boolean

        Dim dr As New DataRequest

        dr.Command = "ixnotro_ProductFiles_d"
        dr.CommandType = CommandType.StoredProcedure
        dr.Transactional = False

        dr.AddParameter("@FileID", fileID)

        Dim result As Integer = _Helper.ExecuteNonQuery(dr)

        Return True

    End Function

    ''' <summary>
    ''' Returns the FileName column for the file. The "" initial value is overwritten by whatever
    ''' ExecuteAndReadString returns.
    ''' </summary>
    Public Function Files_GetFileName(ByVal fileID As String) As String

        Dim dr As New DataRequest

        dr.Command = "ixnotro_ProductFiles_GetFileName_s"
        dr.CommandType = CommandType.StoredProcedure
        dr.Transactional = False

        dr.AddParameter("@FileID", fileID)
        Dim returnFilename As String = ""
        returnFilename = _Helper.ExecuteAndReadString(dr, "FileName")
        Return returnFilename

    End Function

    ''' <summary>
    ''' Stores a caller-supplied key against a file, along with a download count and the purchase
    ''' date in "s" format. Exactly one affected row returns True; any other count returns False.
    ''' </summary>
    Public Function Files_CreateDownloadKey(ByVal downloadKey As String, ByVal fileID As String, ByVal downloads As Integer, ByVal purchaseDate As Date) As Boolean

        Dim dr As New DataRequest

        dr.Command = "ixnotro_DownloadKeys_i"
        dr.CommandType = CommandType.StoredProcedure
        dr.Transactional = False

        dr.AddParameter("@DownloadKey", downloadKey)
        dr.AddParameter("@FileID", fileID)
        dr.AddParameter("@Downloads", downloads)
        dr.AddParameter("@PurchaseDate", purchaseDate.ToString("s", _Culture.DateTimeFormat))

        Dim result As Integer = _Helper.ExecuteNonQuery(dr)
        If result = 0 Then
            Return False
        ElseIf result = 1 Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' The fallback here is an unnamed empty DataTable, unlike the "Result" tables used elsewhere.
    ''' Callers still get a non-null table when the helper returns nothing usable.
    ''' </summary>
    Public Function Files_GetDownloadsForDownloadKey(ByVal downloadKey As String) As DataTable
        Dim files As New DataTable
        Dim dr As New DataRequest
        dr.Command = "ixnotro_ProductFiles_GetDownloadByKey_s"
        dr.CommandType = CommandType.StoredProcedure
        dr.Transactional = False

        dr.AddParameter("@DownloadKey", downloadKey)

        Dim dsr As DataSet = _Helper.ExecuteDataSet(dr)
        If Not dsr Is Nothing Then
            If dsr.Tables.Count > 0 Then files = dsr.Tables(0)
        End If
        Return files
    End Function

    ''' <summary>
    ''' Sends both the download key and the file ID to ixnotro_ProductFiles_u. Returns True only for
    ''' exactly one affected row, so a count of 2 or 0 both return False.
    ''' </summary>
    Public Function Files_RecordDownload(ByVal downloadKey As String, ByVal fileID As String) As Boolean

        Dim dr As New DataRequest

        dr.Command = "ixnotro_ProductFiles_u"
        dr.CommandType = CommandType.StoredProcedure
        dr.Transactional = False

        dr.AddParameter("@DownloadKey", downloadKey)
        dr.AddParameter("@FileID", fileID)

        Dim result As Integer = _Helper.ExecuteNonQuery(dr)
        If result = 0 Then
            Return False
        ElseIf result = 1 Then
            Return True
        End If

        Return False

    End Function

#End Region

#Region " Fraud "

    ''' <summary>
    ''' Adds an IP address to the fraud-check list. Exactly one affected row returns True; any other
    ''' count returns False.
    ''' </summary>
    Public Function Fraud_AddNewIPAddress(ByVal ipAddress As String) As Boolean

        Dim dr As New DataRequest

        dr.Command = "ixnotro_FraudCheckIP_i"
        dr.CommandType = CommandType.StoredProcedure
        dr.Transactional = False

        dr.AddParameter("@IPAddress", ipAddress)

        Dim result As Integer = _Helper.ExecuteNonQuery(dr)
        If result = 0 Then
            Return False
        ElseIf result = 1 Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Adds a domain to the fraud-check list under the same exactly-one-row rule.
    ''' </summary>
    Public Function Fraud_AddNewDomain(ByVal domainName As String) As Boolean

        Dim dr As New DataRequest

        dr.Command = "ixnotro_FraudCheckDomain_i"
        dr.CommandType = CommandType.StoredProcedure
        dr.Transactional = False

        dr.AddParameter("@DomainName", domainName)

        Dim result As Integer = _Helper.ExecuteNonQuery(dr)
        If result = 0 Then
            Return False
        ElseIf result = 1 Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Adds an email address to the fraud-check list under the same exactly-one-row rule.
    ''' </summary>
    Public Function Fraud_AddNewEmail(ByVal emailAddress As String) As Boolean

        Dim dr As New DataRequest

        dr.Command = "ixnotro_FraudCheckEmail_i"
        dr.CommandType = CommandType.StoredProcedure
        dr.Transactional = False

        dr.AddParameter("@EmailAddress", emailAddress)

        Dim result As Integer = _Helper.ExecuteNonQuery(dr)
        If result = 0 Then
            Return False
        ElseIf result = 1 Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Returns True once ExecuteNonQuery comes back, regardless of how many IP rows were removed,
    ''' including none.
    ''' </summary>
    Public Function Fraud_DeleteIP(ByVal ipAddress As String) As Boolean

        Dim dr As New DataRequest

        dr.Command = "ixnotro_FraudCheckIP_d"
        dr.CommandType = CommandType.StoredProcedure
        dr.Transactional = False

        dr.AddParameter("@IPAddress", ipAddress)

        Dim result As Integer = _Helper.ExecuteNonQuery(dr)

        Return True

    End Function

    ''' <summary>
    ''' Returns True once ExecuteNonQuery comes back, regardless of how many domain rows were
    ''' removed.
    ''' </summary>
    Public Function Fraud_DeleteDomain(ByVal domainName As String) As Boolean

        Dim dr As New DataRequest

        dr.Command = "ixnotro_FraudCheckDomain_d"
        dr.CommandType = CommandType.StoredProcedure
        dr.Transactional = False

        dr.AddParameter("@DomainName", domainName)

        Dim result As Integer = _Helper.ExecuteNonQuery(dr)

        Return True

    End Function


    ''' <summary>
    ''' Returns True once ExecuteNonQuery comes back, regardless of how many email rows were
    ''' removed.
    ''' </summary>
    Public Function Fraud_DeleteEmail(ByVal emailAddress As String) As Boolean

        Dim dr As New DataRequest

        dr.Command = "ixnotro_FraudCheckEmail_d"
        dr.CommandType = CommandType.StoredProcedure
        dr.Transactional = False

        dr.AddParameter("@EmailAddress", emailAddress)

        Dim result As Integer = _Helper.ExecuteNonQuery(dr)

        Return True

    End Function

    ''' <summary>
    ''' Sends the IP address, domain and email together in one call. Returns the helper's DataSet
    ''' exactly as received, with none of the null or table-count fallbacks used elsewhere, so
    ''' callers must handle Nothing or an empty set themselves.
    ''' </summary>
    Public Function Fraud_CheckFind(ByVal ipAddress As String, ByVal domainName As String, ByVal emailAddress As String) As DataSet

        Dim dr As New DataRequest

        dr.Command = "ixnotro_FraudCheck_s"
        dr.AddParameter("@IPAddress", ipAddress)
        dr.AddParameter("@DomainName", domainName)
        dr.AddParameter("@EmailAddress", emailAddress)
        dr.CommandType = CommandType.StoredProcedure
        dr.Transactional = False

        Dim ds As DataSet = _Helper.ExecuteDataSet(dr)

        Return ds

    End Function

#End Region

#Region " GiftCertificate "

    ''' <summary>
    ''' Loads a certificate by its string ID. If the helper returns no data set or no tables,
    ''' callers get an empty "Result" table.
    ''' </summary>
    Public Function GiftCertificate_Load(ByVal certificateID As String) As DataTable
        Dim certificates As New DataTable("Result")
        Dim dr As New DataRequest

        With dr
            .Command = "ixnotro_GiftCertificate_s"
            .CommandType = CommandType.StoredProcedure
            .Transactional = False
            .AddParameter("@CertificateID", certificateID)
            Dim dsr As DataSet = _Helper.ExecuteDataSet(dr)
            If Not dsr Is Nothing Then
                If dsr.Tables.Count > 0 Then
                    certificates = dsr.Tables(0)
                End If
            End If
        End With
        Return certificates
    End Function

    ''' <summary>
    ''' Looks up certificates by integer order ID through SelectByID.
    ''' </summary>
    Public Function GiftCertificate_SelectByOrderID(ByVal orderID As Integer) As DataTable
        Return SelectByID(orderID, "ixnotro_GiftCertificate_ByOrderID_s")
    End Function

    ''' <summary>
    ''' Rewrites the certificate's amount, amount used and order number. Both decimals are sent as
    ''' "F" strings formatted with _Culture. success is True only when at least one row is reported
    ''' affected.
    ''' </summary>
    Public Function GiftCertificate_Update(ByVal certificateID As String, ByVal amount As Decimal, ByVal orderNumber As Integer, ByVal amountUsed As Decimal) As Boolean
        Dim success As Boolean = False
        Dim rows As Integer = 0
        Dim dr As New DataRequest()
        With dr
            .Command = "ixnotro_GiftCertificate_u"
            .CommandType = CommandType.StoredProcedure
            .AddParameter("@CertificateID", certificateID)
            .AddParameter("@Amount", amount.ToString("F", _Culture.NumberFormat))
            .AddParameter("@AmountUsed", amountUsed.ToString("F", _Culture.NumberFormat))
            .AddParameter("@OrderNumber", orderNumber)
            .Transactional = False
            If _Helper.ExecuteNonQuery(dr) > 0 Then
                success = True
            Else
                success = False
            End If
        End With
        Return success
    End Function

    ''' <summary>
    ''' Takes the same parameters as GiftCertificate_Update but inserts instead. certificateID comes
    ''' from the caller, and the method returns True only when at least one row is reported
    ''' affected.
    ''' </summary>
    Public Function GiftCertificate_Save(ByVal certificateID As String, ByVal amount As Decimal, ByVal orderNumber As Integer, ByVal amountUsed As Decimal) As Boolean
        Dim dr As New DataRequest
        With dr
            .Command = "ixnotro_GiftCertificate_i"
            .CommandType = CommandType.StoredProcedure
            .AddParameter("@CertificateID", certificateID)
            .AddParameter("@Amount", amount.ToString("F", _Culture.NumberFormat))
            .AddParameter("@AmountUsed", amountUsed.ToString("F", _Culture.NumberFormat))
            .AddParameter("@OrderNumber", orderNumber)
            .Transactional = False
            If _Helper.ExecuteNonQuery(dr) > 0 Then
                Return True
            Else
                Return False
            End If
        End With
    End Function

    ''' <summary>
    ''' success stays False unless ExecuteNonQuery reports one or more affected rows. Deleting an
    ''' unknown certificate ID therefore returns False.
    ''' </summary>
    Public Function GiftCertificate_Delete(ByVal certificateID As String) As Boolean
        Dim success As Boolean = False
        Try
            Dim dr As New DataRequest()
            With dr
                .Command = "ixnotro_GiftCertificate_d"
                .CommandType = CommandType.StoredProcedure
                .AddParameter("@CertificateID", certificateID)
                .Transactional = False
                If _Helper.ExecuteNonQuery(dr) > 0 Then
                    success = True
                Else
                    success = False
                End If
            End With
        Catch ex As Exception
            Throw ex
        End Try
        Return success
    End Function

    ''' <summary>
    ''' Unlike the other certificate methods, success is judged by a Result column the procedure
    ''' returns, not by a row count. Only a value of exactly 1 gives True; 0, 2 or any other value
    ''' gives False.
    ''' </summary>
    Public Function GiftCertificate_UpdateAmountUsed(ByVal certificateID As String, ByVal amount As Decimal) As Boolean
        Dim dr As New DataRequest
        With dr
            .Command = "ixnotro_GiftCertificate_AmountUsed_u"
            .CommandType = CommandType.StoredProcedure
            .AddParameter("@CertificateID", certificateID)
            .AddParameter("@Amount", amount.ToString("F", _Culture.NumberFormat))
            .Transactional = False

            Dim result As Integer = 0
            result = _Helper.ExecuteAndReadInteger(dr, "Result")

            If result = 1 Then
                Return True
            Else
                Return False
            End If

        End With
    End Function

#End Region

#Region " HomePage  "

    ''' <summary>
    ''' Returns the full DataSet for a block through SelectDataSetByID, so a caller can read more
    ''' than one result table.
    ''' </summary>
    Public Function HomepageBlock_Load(ByVal id As Integer) As DataSet
        Return SelectDataSetByID(id, "ixnotro_HomepageBlock_s")
    End Function

    ''' <summary>
    ''' Rewrites a block's column number, sort order, type and content in one call. Returns True
    ''' when at least one row is reported affected.
    ''' </summary>
    Public Function HomepageBlock_Update(ByVal id As Integer _
    , ByVal columnNumber As Integer _
    , ByVal sortOrder As Integer _
    , ByVal blockType As Integer _
    , ByVal blockContent As String) As Boolean
        Try
            Dim dr As New DataRequest
            With dr
                .Command = "ixnotro_HomepageBlock_u"
                .CommandType = CommandType.StoredProcedure
                .AddParameter("@ID", id)
                .AddParameter("@ColumnNumber", columnNumber)
                .AddParameter("@SortOrder", sortOrder)
                .AddParameter("@BlockType", blockType)
                .AddParameter("@BlockContent", blockContent)
                .Transactional = False
                If _Helper.ExecuteNonQuery(dr) > 0 Then
                    Return True
                Else
                    Return False
                End If
            End With
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Changes only the sort order, so blocks can be reordered without resending their content.
    ''' </summary>
    Public Function HomepageBlock_UpdateSortOrder(ByVal id As Integer _
    , ByVal sortOrder As Integer) As Boolean
        Try
            Dim dr As New DataRequest
            With dr
                .Command = "ixnotro_HomepageBlock_SortOrder_u"
                .CommandType = CommandType.StoredProcedure
                .AddParameter("@ID", id)
                .AddParameter("@SortOrder", sortOrder)
                .Transactional = False
                If _Helper.ExecuteNonQuery(dr) > 0 Then
                    Return True
                Else
                    Return False
                End If
            End With
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Inserts a block and returns the value read from the NewID column, starting from 0.
    ''' </summary>
    Public Function HomepageBlock_Save(ByVal columnNumber As Integer _
     , ByVal sortOrder As Integer _
     , ByVal blockType As Integer _
     , ByVal blockContent As String) As Integer
        Dim newID As Integer = 0
        Dim dr As New DataRequest
        With dr
            .Command = "ixnotro_HomepageBlock_i"
            .CommandType = CommandType.StoredProcedure
            .AddParameter("@ColumnNumber", columnNumber)
            .AddParameter("@SortOrder", sortOrder)
            .AddParameter("@BlockType", blockType)
            .AddParameter("@BlockContent", blockContent)
            .Transactional = False
            newID = _Helper.ExecuteAndReadInteger(dr, "NewID")
        End With
        Return newID
    End Function

    Public Function HomepageBlock_Delete(ByVal id As Integer) As Boolean
        Return DeleteByID(id, "ixnotro_HomepageBlock_d")
    End Function

    ''' <summary>
    ''' Returns the helper's DataSet for the column number without any fallback, so it may be
    ''' Nothing or hold no tables.
    ''' </summary>
    Public Function HomepageBlock_LoadForColumn(ByVal columnNumber As Integer) As DataSet
        Dim dr As New DataRequest

        With dr
            .Command = "ixnotro_HomepageBlock_ForColumn_s"
            .AddParameter("@ColumnNumber", columnNumber)
            .CommandType = CommandType.StoredProcedure
            .Transactional = False
            Dim ds As DataSet = _Helper.ExecuteDataSet(dr)
            Return ds
        End With
    End Function

#End Region

#Region " Homepage Block Item "

    ''' <summary>
    ''' Loads one block item by its integer ID through SelectByID.
    ''' </summary>
    Public Function HomepageBlockItem_Load(ByVal id As Integer) As DataTable
        Return SelectByID(id, "ixnotro_HomepageBlockItem_s")
    End Function

    ''' <summary>
    ''' Rewrites an item's sort order, content and owning block ID. Returns True when at least one
    ''' row is reported affected.
    ''' </summary>
    Public Function HomepageBlockItem_Update(ByVal id As Integer _
    , ByVal sortOrder As Integer _
    , ByVal itemContent As String _
    , ByVal blockID As Integer) As Boolean
        Try
            Dim dr As New DataRequest
            With dr
                .Command = "ixnotro_HomepageBlockItem_u"
                .CommandType = CommandType.StoredProcedure
                .AddParameter("@ID", id)
                .AddParameter("@SortOrder", sortOrder)
                .AddParameter("@ItemContent", itemContent)
                .AddParameter("@BlockID", blockID)
                .Transactional = False
                If _Helper.ExecuteNonQuery(dr) > 0 Then
                    Return True
                Else
                    Return False
                End If
            End With
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Reorders a single item without touching its content or owning block.
    ''' </summary>
    Public Function HomepageBlockItem_UpdateSortOrder(ByVal id As Integer _
    , ByVal sortOrder As Integer) As Boolean
        Try
            Dim dr As New DataRequest
            With dr
                .Command = "ixnotro_HomepageBlockItem_SortOrder_u"
                .CommandType = CommandType.StoredProcedure
                .AddParameter("@ID", id)
                .AddParameter("@SortOrder", sortOrder)
                .Transactional = False
                If _Helper.ExecuteNonQuery(dr) > 0 Then
                    Return True
                Else
                    Return False
                End If
            End With
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Inserts an item under blockID and returns the value read from the NewID column.
    ''' </summary>
    Public Function HomepageBlockItem_Save(ByVal sortOrder As Integer _
    , ByVal itemContent As String _
    , ByVal blockID As Integer) As Integer
        Dim newID As Integer = 0
        Dim dr As New DataRequest
        With dr
            .Command = "ixnotro_HomepageBlockItem_i"
            .CommandType = CommandType.StoredProcedure
            .AddParameter("@SortOrder", sortOrder)
            .AddParameter("@ItemContent", itemContent)
            .AddParameter("@BlockID", blockID)
            .Transactional = False
            newID = _Helper.ExecuteAndReadInteger(dr, "NewID")
        End With

        Return newID
    End Function

    Public Function HomepageBlockItem_Delete(ByVal id As Integer) As Boolean
        Return DeleteByID(id, "ixnotro_HomepageBlockItem_d")
    End Function

    ''' <summary>
    ''' Returns the items of one block. If the helper returns nothing usable, callers get an empty
    ''' "Result" table.
    ''' </summary>
    Public Function HomepageBlockItem_LoadForBlock(ByVal blockID As Integer) As DataTable
        Dim blocks As New DataTable("Result")
        Dim dr As New DataRequest

        With dr
            .Command = "ixnotro_HomepageBlockItem_ForBlock_s"
            ' The block ID is sent under the name @ID here, whereas the item update and insert
            ' methods send it as @BlockID.
            .AddParameter("@ID", blockID)
            .CommandType = CommandType.StoredProcedure
            .Transactional = False
            Dim dsr As DataSet = _Helper.ExecuteDataSet(dr)
            If Not dsr Is Nothing Then
                If dsr.Tables.Count > 0 Then blocks = dsr.Tables(0)
            End If
        End With
        Return blocks
    End Function

#End Region

#Region " Mailing Lists "

    ''' <summary>
    ''' Returns every mailing list; MailingList_GetPublicLists below calls a separate procedure for
    ''' the public ones.
    ''' </summary>
    Public Function MailingList_GetLists() As DataTable
        Return RunSelectProcedure("ixnotro_MailingList_All_s")
    End Function

    Public Function MailingList_GetPublicLists() As DataTable
        Return RunSelectProcedure("ixnotro_MailingList_Public_s")
    End Function

    Public Function MailingList_GetInfo(ByVal listID As Integer) As DataTable
        Return SelectByID(listID, "ixnotro_MailingList_s")
    End Function

    ''' <summary>
    ''' isPrivate is sent as the integer the caller passes, not mapped from a Boolean. Returns True
    ''' only for exactly one affected row, and returns no new list ID.
    ''' </summary>
    Public Function MailingList_CreateList(ByVal name As String, ByVal isPrivate As Integer) As Boolean

        Dim dr As New DataRequest

        dr.Command = "ixnotro_MailingList_i"
        dr.CommandType = CommandType.StoredProcedure
        dr.Transactional = False

        dr.AddParameter("@Name", name)
        dr.AddParameter("@IsPrivate", isPrivate)

        Dim result As Integer = _Helper.ExecuteNonQuery(dr)

        If result = 0 Then
            Return False
        ElseIf result = 1 Then
            Return True
        End If

        Return False

    End Function

    Public Function MailingList_DeleteList(ByVal listID As Integer) As Boolean

        Return DeleteByID(listID, "ixnotro_MailingList_d")

    End Function

    ''' <summary>
    ''' Updates a list's name and privacy value by ID. Returns True when at least one row is
    ''' reported affected.
    ''' </summary>
    Public Function MailingList_UpdateList(ByVal listID As Integer _
                                     , ByVal name As String _
                                     , ByVal isPrivate As Integer) As Boolean
        Try
            Dim dr As New DataRequest
            With dr
                .Command = "ixnotro_MailingList_u"
                .CommandType = CommandType.StoredProcedure
                .AddParameter("@ID", listID)
                .AddParameter("@IsPrivate", isPrivate)
                .AddParameter("@Name", name)
                .Transactional = False
                If _Helper.ExecuteNonQuery(dr) > 0 Then
                    Return True
                Else
                    Return False
                End If
            End With
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns True whenever ExecuteNonQuery comes back without an exception, whatever row count it
    ''' reports.
    ''' </summary>
    Public Function MailingList_AddMember(ByVal listID As Integer, ByVal emailAddress As String) As Boolean

        Dim dr As New DataRequest

        dr.Command = "ixnotro_MailingList_Member_i"
        dr.CommandType = CommandType.StoredProcedure
        dr.Transactional = False

        dr.AddParameter("@ID", listID)
        dr.AddParameter("@EmailAddress", emailAddress)

        Dim result As Integer = _Helper.ExecuteNonQuery(dr)

        Return True

    End Function

    ''' <summary>
    ''' Returns True when at least one membership row was removed. An address that was not on the
    ''' list gives a count of 0 and therefore False.
    ''' </summary>
    Public Function MailingList_RemoveMember(ByVal listID As Integer, ByVal emailAddress As String) As Boolean
        Try
            Dim dr As New DataRequest
            With dr
                .Command = "ixnotro_MailingList_Member_d"
                .CommandType = CommandType.StoredProcedure
                .AddParameter("@ID", listID)
                .AddParameter("@EmailAddress", emailAddress)
                .Transactional = False
                If _Helper.ExecuteNonQuery(dr) > 0 Then
                    Return True
                Else
                    Return False
                End If
            End With
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns the members of a list; MailingList_GetNonMembers below returns the non-members
    ''' through a separate procedure.
    ''' </summary>
    Public Function MailingList_GetMembers(ByVal listID As Integer) As DataTable
        Return SelectByID(listID, "ixnotro_MailingList_Members_s")
    End Function

    Public Function MailingList_GetNonMembers(ByVal listID As Integer) As DataTable
        Return SelectByID(listID, "ixnotro_MailingList_NonMembers_s")
    End Function

    ''' <summary>
    ''' Clears all members of a list through DeleteByID. The Boolean result follows that shared
    ''' helper's rule.
    ''' </summary>
    Public Function MailingList_RemoveAllMemebers(ByVal listID As Integer) As Boolean
        Return DeleteByID(listID, "ixnotro_MailingList_Members_d")
    End Function

    ''' <summary>
    ''' Membership is true when the EmailAddress column reads back as a non-empty string. In VB,
    ''' Nothing compares equal to "", so a null read also leaves retVal False.
    ''' </summary>
    Public Function MailingList_CheckMembership(ByVal listID As Integer, ByVal emailAddress As String) As Boolean

        Dim retVal As Boolean = False
        Dim dr As New DataRequest
        dr.Command = "ixnotro_MailingList_CheckMembership_s"
        dr.CommandType = CommandType.StoredProcedure
        dr.Transactional = False
        dr.AddParameter("@ID", listID)
        dr.AddParameter("@EmailAddress", emailAddress)
        Dim result As String = _Helper.ExecuteAndReadString(dr, "EmailAddress")
        If result <> "" Then retVal = True
        Return retVal
    End Function

#End Region

#Region " Manufacturers "
    ''' <summary>
    ''' Loads one manufacturer by integer ID through SelectByID.
    ''' </summary>
    Public Function Manufacturer_Load(ByVal id As Integer) As DataTable
        Return SelectByID(id, "ixnotro_Manufacturer_s")
    End Function

    Public Function Manufacturer_Update(ByVal id As Integer _
    , ByVal displayName As String _
    , ByVal emailAddress As String _
    , ByVal addressXml As String) As Boolean
        Try
            Dim dr As New DataRequest
            With dr
                .Command = "ixnotro_Manufacturer_u"
                .CommandType = CommandType.StoredProcedure
                .AddParameter("@DisplayName", displayName)
                .AddParameter("@EmailAddress", emailAddress)
                .AddParameter("@Address", addressXml)
                .AddParameter("@ID", id)
                .Transactional = False
                If _Helper.ExecuteNonQuery(dr) > 0 Then
                    Return True
                Else
                    Return False
                End If
            End With
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Inserts a manufacturer and returns the value read from the NewID column, starting from 0.
    ''' </summary>
    Public Function Manufacturer_Save(ByVal displayName As String _
    , ByVal emailAddress As String _
    , ByVal addressXml As String) As Integer
        Dim newID As Integer = 0
        Dim dr As New DataRequest
        With dr
            .Command = "ixnotro_Manufacturer_i"
            .CommandType = CommandType.StoredProcedure
            .AddParameter("@DisplayName", displayName)
            .AddParameter("@EmailAddress", emailAddress)
            .AddParameter("@Address", addressXml)
            .Transactional = False
            newID = _Helper.ExecuteAndReadInteger(dr, "NewID")
        End With
        Return newID
    End Function

    Public Function Manufacturer_Delete(ByVal id As Integer) As Boolean
        Return DeleteByID(id, "ixnotro_Manufacturer_d")
    End Function

    Public Function Manufacturer_GetAll() As DataTable
        Return RunSelectProcedure("ixnotro_Manufacturers_s")
    End Function

    ''' <summary>
    ''' Sends the start and end characters as given. Unlike most readers in this file, it returns
    ''' Nothing rather than an empty table when the helper returns no data set or one with no
    ''' tables, so callers must check for Nothing.
    ''' </summary>
    Public Function Manufacturer_GetAllAlphabetical(ByVal startCharacter As String _
       , ByVal endCharacter As String) As DataTable
        Dim dr As New DataRequest()
        With dr
            .Command = "ixnotro_Manufacturers_Alphabetical_s"
            .CommandType = CommandType.StoredProcedure
            .AddParameter("@StartCharacter", startCharacter)
            .AddParameter("@EndCharacter", endCharacter)
            .Transactional = False
            Dim ds As DataSet = _Helper.ExecuteDataSet(dr)
            If Not ds Is Nothing Then
                If ds.Tables.Count > 0 Then
                    Return ds.Tables(0)
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        End With
    End Function

    ''' <summary>
    ''' Returns the helper's DataSet of alphabetical counts directly, with no fallback for Nothing.
    ''' </summary>
    Public Function Manufacturer_GetAllAlphabeticalCounts() As DataSet
        Dim dr As New DataRequest()
        With dr
            .Command = "ixnotro_Manufacturers_AlphabeticalCount_s"
            .CommandType = CommandType.StoredProcedure
            .Transactional = False
            Dim ds As DataSet = _Helper.ExecuteDataSet(dr)
            Return ds
        End With
    End Function

#End Region

#Region " Orders "

    ''' <summary>
    ''' Returns the first table for the user. The fallback is an empty table named "Results", which
    ''' differs from the "Result" name used by other readers.
    ''' </summary>
    Public Function Order_GetLastCartForUser(ByVal userID As Integer) As DataTable
        Dim retVal As New DataTable("Results")
        Dim dr As New DataRequest
        With dr
            .Command = "ixnotro_Orders_LastCartForUser_s"
            .CommandType = CommandType.StoredProcedure
            .AddParameter("@UserID", userID)
            .Transactional = False
            Dim ds As DataSet = _Helper.ExecuteDataSet(dr)
            If (Not ds Is Nothing) Then
                If (ds.Tables.Count > 0) Then
                    retVal = ds.Tables(0)
                End If
            End If
            ' This only clears the local variable. retVal still refers to the table taken from the
            ' data set.
            ds = Nothing
        End With
        Return retVal
    End Function

    ''' <summary>
    ''' Loads an order as a full DataSet through SelectDataSetByID, so the caller can receive
    ''' several result tables.
    ''' </summary>
    Public Function Order_Load(ByVal id As Integer) As DataSet
        Return SelectDataSetByID(id, "ixnotro_Order_s")
    End Function

    ''' <summary>
    ''' Deletes an order by ID through the shared DeleteByID helper.
    ''' </summary>
    Public Function Order_Delete(ByVal id As Integer) As Boolean
        Return DeleteByID(id, "ixnotro_Order_d")
    End Function


#End Region

End Class
