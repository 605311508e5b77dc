Imports System
Imports System.Web
Imports System.Data.SqlClient
Imports TorriTra.IXNOTRO.Core.Catalog
Imports TorriTra.IXNOTRO.Core.Membership
Imports TorriTra.IXNOTRO.Core.Orders
Imports TorriTra.IXNOTRO.Core.Security
Imports TorriTra.IXNOTRO.Core.SettingsManagement


''' <summary>
''' Shared helpers that keep per-visitor state in ASP.NET session keys "AuthenticatedUser", "cartID"
''' and "CachedPermissions", and mirror the cart ID and username in cookies when the browser reports
''' cookie support.
''' </summary>
Public NotInheritable Class IXNOTRO2004Store

#Region "User Authentication and Session Management"

  Public Shared Function LoginUser(ByVal username As String, _
                                   ByVal password As String, _
                                   ByVal remember As Boolean) As Boolean

    ' Stays False if authentication fails or the account cannot be loaded afterwards.
    Dim blnSuccess As Boolean = False

    If MembershipServices.AuthenticateUser(username, password) Then
      Dim u As UserAccount = MembershipServices.GetUser(username)
      If Not u Is Nothing Then
        ' The session entry must be set before AssignOrderToUser, which reads the user through
        ' GetCurrentUser rather than from its arguments.
        HttpContext.Current.Session("AuthenticatedUser") = u
        If remember Then

          ' This tests the browser's declared capability, not whether the request actually carried
          ' cookies.
          If Not HttpContext.Current.Request.Browser.Cookies = False Then

            Try

              Dim ck As New HttpCookie(WebAppSettings.UserCookieName, username)
              ' Date.MaxValue makes the username cookie persistent; a failure here is only traced,
              ' and the login still succeeds.
              ck.Expires = Date.MaxValue
              HttpContext.Current.Response.Cookies.Add(ck)

            Catch ex As Exception
              HttpContext.Current.Trace.Warn(ex.Message)
            End Try

          End If

        End If

        AssignOrderToUser(u.ID, u.UserName)
        blnSuccess = True

      Else
        EventLog.LogEvent("Create New Account", "Couldn't load username " & username & " after creation.")
      End If

    End If

    Return blnSuccess

  End Function

  '***************************************
  'Assign stale cart to user database ID if necessary
  '***************************************
  Private Shared Sub AssignOrderToUser(ByVal userID As Integer, ByVal userName As String)
    Dim sCart As Order
    ' Runs only when a cart ID can be found. GetCurrentShoppingCart may hand back a fresh cart if
    ' the stored one is no longer a shopping cart or belongs to someone else.
    If UserHasCart() Then

      sCart = GetCurrentShoppingCart()
      If Not sCart Is Nothing Then
        ' Each GetCurrentUser call reloads the account by ID, so these two lines perform two
        ' lookups.
        sCart.UserID = GetCurrentUser.ID
        sCart.UserName = GetCurrentUser.UserName
        OrderServices.SaveOrder(sCart)
        ' The merge is called after the save, so the stored cart already carries the user's name
        ' and ID.
        OrderServices.MergeCarts(sCart.UserName, sCart.ID)
      End If
      sCart = Nothing
    End If

  End Sub

  Public Shared Function IsUserAuthenticated() As Boolean

    Dim blnSuccess As Boolean = False

    ' Any object under the session key counts as logged in; nothing here checks its type or age.
    If Not HttpContext.Current.Session("AuthenticatedUser") Is Nothing Then
      blnSuccess = True
    End If

    Return blnSuccess

  End Function

  Public Shared Function GetCurrentUser() As TorriTra.IXNOTRO.Core.Membership.UserAccount
    If IXNOTRO2004Store.IsUserAuthenticated Then
      Dim theUser As UserAccount = DirectCast(HttpContext.Current.Session("AuthenticatedUser"), UserAccount)
      ' Returns a freshly loaded account each time rather than the object kept in session.
      Return MembershipServices.GetUserByID(theUser.ID)
    End If
    Return Nothing
  End Function

  Public Shared Sub UpdateCurrentUser(ByRef u As UserAccount)
    Dim curUser As UserAccount = GetCurrentUser()
    If Not curUser Is Nothing Then
      ' Updates for any account other than the logged-in one are silently ignored; on a match the
      ' session copy is replaced with u.
      If curUser.ID = u.ID Then
        MembershipServices.UpdateUser(u)
        HttpContext.Current.Session("AuthenticatedUser") = u
      End If
    End If
  End Sub

  Public Shared Function UserHasCart() As Boolean

    Dim blnSuccess As Boolean
    Dim intOrder As Integer
    blnSuccess = False
    intOrder = 0

    ' GetCurrentCartID may consult the session, the cookie and the database, so this is not a
    ' cheap check.
    intOrder = GetCurrentCartID()

    If intOrder > 0 Then
      blnSuccess = True
    Else
      blnSuccess = False
    End If

    Return blnSuccess

  End Function

  Public Shared Function GetCurrentShoppingCart() As TorriTra.IXNOTRO.Core.Orders.Order
    Dim intID As Integer = 0
    Dim c As Order

    ' If the ID resolves to a missing order, an order not in ShoppingCart status, or one owned by
    ' another user, a new order replaces it. Only authenticated visitors' new orders are saved
    ' here. For example, a cookie holding 42 for an already placed order yields a new cart, and
    ' the session and cookie are overwritten with its ID.
    intID = GetCurrentCartID()

    If intID > 0 Then
      c = OrderServices.GetExistingOrder(intID)
      If Not c Is Nothing Then
        If Not c.StatusCode = OrderStatusCode.ShoppingCart OrElse Not CartBelongsToCurrentVisitor(c) Then
          c = OrderServices.GetNewOrder
          If IsUserAuthenticated Then
            c.UserName = GetCurrentUser.UserName
            c.UserID = GetCurrentUser.ID
            OrderServices.SaveOrder(c)
          End If
        End If
      Else
        c = OrderServices.GetNewOrder
        If IsUserAuthenticated Then
          c.UserName = GetCurrentUser.UserName
          c.UserID = GetCurrentUser.ID
          OrderServices.SaveOrder(c)
        End If
      End If
    Else
      c = OrderServices.GetNewOrder
      If IsUserAuthenticated Then
        c.UserName = GetCurrentUser.UserName
        c.UserID = GetCurrentUser.ID
        OrderServices.SaveOrder(c)
      End If
    End If

    HttpContext.Current.Session("cartID") = c.ID

    If Not HttpContext.Current.Request.Browser.Cookies = False Then

      Try

        Dim ck As New System.Web.HttpCookie(WebAppSettings.CartCookieName, CStr(c.ID))
        ' The expiry is renewed on every call, so the cookie lapses CartCookieTime minutes after
        ' the last cart access.
        ck.Expires = Now.AddMinutes(WebAppSettings.CartCookieTime)
        HttpContext.Current.Response.Cookies.Add(ck)

      Catch ex As Exception

        EventLog.LogEvent(ex)

      End Try

    End If

    Return c

  End Function

  Private Shared Function CartBelongsToCurrentVisitor(ByVal c As Order) As Boolean
    ' Carts with no owner (UserID below 1) belong to whoever holds their ID; owned carts match
    ' only the same logged-in user.
    If c.UserID < 1 Then
      Return True
    End If
    If IsUserAuthenticated Then
      Dim u As UserAccount = GetCurrentUser()
      If Not u Is Nothing AndAlso u.ID = c.UserID Then
        Return True
      End If
    End If
    Return False
  End Function

  Private Shared Function GetCurrentCartID() As Integer

    ' Lookup order is session, then cookie, then the user's last cart in the database. A value
    ' below 1 at any stage, including the -1 written by ClearCurrentCartID, falls through to the
    ' next source.
    Dim intOrder As Integer = 0
    If Not HttpContext.Current.Session("cartID") Is Nothing Then
      intOrder = CInt(HttpContext.Current.Session("cartID"))
    End If

    'If the order is zero and they have saved before, look in the cookie to see if they are a return visitor
    If WebAppSettings.SaveCartIDToCookie Then
      If intOrder < 1 Then
        If Not HttpContext.Current.Request.Browser.Cookies = False Then
          Dim ck As System.Web.HttpCookie = HttpContext.Current.Request.Cookies.Item(WebAppSettings.CartCookieName)
          If Not ck Is Nothing Then
            ' TryParse sets intOrder to 0 when the value is not a number, e.g. "abc", so the next
            ' fallback still applies.
            Integer.TryParse(ck.Value, intOrder)
          End If
          ck = Nothing
        End If
      End If
    End If

    If intOrder < 1 And IsUserAuthenticated Then
      ' Even after ClearCurrentCartID, a logged-in user can be handed their last cart again
      ' through this lookup.
      intOrder = OrderServices.GetLastCartIDForUser(GetCurrentUser.ID)
    End If
    Return intOrder

  End Function

  Public Shared Function ClearCurrentCartID() As Boolean

    ' Always returns True; cookie errors are only logged.
    Dim success As Boolean = True

    HttpContext.Current.Session("cartID") = -1

    If Not HttpContext.Current.Request.Browser.Cookies = False Then

      Try

        Dim ck As New HttpCookie(WebAppSettings.CartCookieName, "-1")
        ck.Expires = Now.AddMinutes(WebAppSettings.CartCookieTime)
        HttpContext.Current.Response.Cookies.Add(ck)

      Catch ex As Exception
        EventLog.LogEvent(ex)
      End Try

    End If

    Return success

  End Function

#End Region

#Region "Authorization"

  Private Shared Function GetCurrentPermissions() As RolePermission()
    ' Only a non-Nothing result is cached, so a Nothing result is queried again on the next call.
    ' With no logged-in user, GetCurrentUser returns Nothing and the member access throws;
    ' AuthorizeCurrentUser catches that and reports not authorized.
    If HttpContext.Current.Session("CachedPermissions") Is Nothing Then
      Dim perms As RolePermission() = SecurityServices.Roles.GetPermissionsForUser(GetCurrentUser.UserName)
      If Not perms Is Nothing Then
        HttpContext.Current.Session("CachedPermissions") = perms
      End If
      Return perms
    Else
      Return CType(HttpContext.Current.Session("CachedPermissions"), RolePermission())
    End If
  End Function

  Public Shared Sub CheckThisPage(ByVal ParamArray permissions As RolePermission())
    ' An empty returnURL makes a failed check fall back to the referrer as the return address.
    CheckThisPage("", permissions)
  End Sub

  Public Shared Sub CheckThisPage(ByVal returnURL As String, ByVal ParamArray permissions As RolePermission())
    ' Anonymous visitors go to login.aspx, and logged-in users lacking any requested permission go
    ' to nopermission.aspx. Redirect with True ends the response, so the page does not continue.
    If IXNOTRO2004Store.IsUserAuthenticated Then
      Dim authorized As Boolean = False
      Dim usr As UserAccount = GetCurrentUser()
      If Not usr Is Nothing Then
        If IXNOTRO2004Store.AuthorizeCurrentUser(permissions) Then
          authorized = True
        End If
      End If
      ' A lone DenyStoreAdministratorRedirect lets any logged-in user through, whatever their
      ' permissions.
      If permissions.Length = 1 AndAlso permissions(0) = RolePermission.DenyStoreAdministratorRedirect Then
        authorized = True
      End If
      If Not authorized Then
        Dim failedName As String = String.Empty
        If Not usr Is Nothing Then failedName = usr.UserName
        EventLog.LogEvent("Security Checker", "Authorization Failed for " & failedName & " for permissions " & permissions.ToString)
        If returnURL.Length > 0 Then
          HttpContext.Current.Response.Redirect("nopermission.aspx?returnURL=" & HttpContext.Current.Server.UrlEncode(returnURL), True)
        Else
          If Not HttpContext.Current.Request.UrlReferrer Is Nothing Then
            If Not HttpContext.Current.Request.UrlReferrer.AbsoluteUri Is Nothing Then
              HttpContext.Current.Response.Redirect("nopermission.aspx?returnURL=" & HttpContext.Current.Server.UrlEncode(HttpContext.Current.Request.UrlReferrer.AbsoluteUri.ToString), True)
            Else
              HttpContext.Current.Response.Redirect("nopermission.aspx", True)
            End If
          Else
            HttpContext.Current.Response.Redirect("nopermission.aspx", True)
          End If
        End If
      End If
    Else
      If Not HttpContext.Current.Request.RawUrl Is Nothing Then
        HttpContext.Current.Response.Redirect("login.aspx?returnURL=" & HttpContext.Current.Server.UrlEncode(HttpContext.Current.Request.RawUrl.ToString), True)
      Else
        If Not HttpContext.Current.Request.UrlReferrer Is Nothing Then
          HttpContext.Current.Response.Redirect("login.aspx?returnURL=" & HttpContext.Current.Request.UrlReferrer.ToString)
        Else
          HttpContext.Current.Response.Redirect("login.aspx")
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' All requested permissions must be held. For example, requesting {A, B} while holding only {A}
  ''' returns False at B. An empty request with a non-Nothing permission list returns True, and a
  ''' Nothing list or any exception returns False.
  ''' </summary>
  Public Shared Function AuthorizeCurrentUser(ByVal ParamArray permissions As RolePermission()) As Boolean
    Dim authorized As Boolean = False
    Try
      Dim perms As RolePermission() = GetCurrentPermissions()
      If Not perms Is Nothing Then
        Dim matched As Boolean
        For i As Integer = 0 To permissions.Length - 1
          matched = False
          For j As Integer = 0 To perms.Length - 1
            If perms(j) = permissions(i) Then
              matched = True
            End If
          Next j
          If Not matched Then
            Return False
          End If
        Next i
        authorized = True
      End If
    Catch ex As Exception
      authorized = False
    End Try
    Return authorized
  End Function

#End Region

#Region "Checkout Helper Functions"

  Public Shared Function RunCheckout()
    ' Uses the current cart, which may create and save a new one as a side effect.
    Return RunCheckout(GetCurrentShoppingCart())
  End Function

  Public Shared Function RunCheckout(ByRef o As Order)
    ' Response.Redirect(url) ends the response, so the first unmet stage wins. The order is login,
    ' items, shipping address, billing address, shipping method, payment method, then confirm.
    If Not IsUserAuthenticated Then
      HttpContext.Current.Response.Redirect("Checkout_Login.aspx")
    End If

    ' An order without an owner is given the current user before the pipeline runs.
    If o.UserID < 1 Then
      o.UserID = GetCurrentUser.ID
      o.UserName = GetCurrentUser.UserName
      OrderServices.SaveOrder(o)
    End If

    Dim pl As Pipelines.OrderPipelineResponse = Pipelines.CheckoutPipeline.Run(o)

    If Not pl.HasItems Then
      HttpContext.Current.Response.Redirect(WebAppSettings.SiteStandardRoot & "cart.aspx")
    End If

    If pl.ShippingAddressRequired And Not pl.ShippingAddressReady Then
      HttpContext.Current.Response.Redirect("Checkout_Address.aspx")
    End If

    If pl.BillingAddressRequired And Not pl.BillingAddressReady Then
      HttpContext.Current.Response.Redirect("Checkout_Address.aspx")
    End If

    If pl.ShippingMethodRequired And Not pl.ShippingMethodReady Then
      HttpContext.Current.Response.Redirect("Checkout_Shipping.aspx")
    End If

    If pl.PaymentMethodRequired And Not pl.PaymentMethodReady Then
      HttpContext.Current.Response.Redirect("Checkout_Shipping.aspx")
    End If

    ' If no condition redirects, control returns to the caller with no value set.
    If pl.ReadyForCheckout = True Then
      HttpContext.Current.Response.Redirect("Checkout_Confirm.aspx")
    End If

  End Function

#End Region

End Class
