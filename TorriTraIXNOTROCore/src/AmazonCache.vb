Imports TorriTra.AmazonWebServices3
Imports TorriTra.Utilities
''' <summary>
''' Shared class used to cache the results of Amazon Web Service requests.
''' </summary>
''' <remarks>
''' Access to the Amazon web service is throttled per developer ID.  That means that while
''' you may have many customers all with unique Amazon Associate ID's they are all utilizing
''' the same developer ID.  Due to this you are limited to a single request per second per
''' developer ID.  
''' </remarks>
Public NotInheritable Class AmazonCache

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Needs a current HTTP request. Results are cached per ASIN for one hour from insertion,
    ''' with absolute expiry. A Nothing result is never cached, so later calls for that ASIN ask
    ''' the service again.
    ''' </summary>
    Public Shared Function GetAmazonProduct(ByVal asin As String) As AmazonWebServices3.AmazonProduct
        Dim cached As AmazonProduct = CType(System.Web.HttpContext.Current.Cache("AmazonProduct" & asin), AmazonProduct)
        If (cached Is Nothing) Then
            Dim ap As AmazonProduct = AmazonWebServices3.AmazonWebServices3.FindAmazonProduct(asin, WebAppSettings.AmazonAssociateID)
            If (Not ap Is Nothing) Then
                System.Web.HttpContext.Current.Cache.Insert("AmazonProduct" & asin, ap, Nothing, DateTime.Now.AddHours(1), System.Web.Caching.Cache.NoSlidingExpiration)
            End If
            Return ap
        Else
            Return cached
        End If
    End Function

End Class
