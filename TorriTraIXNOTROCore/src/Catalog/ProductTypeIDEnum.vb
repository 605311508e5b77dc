Namespace Catalog
    ''' <summary>
    ''' Product type ids with a fixed meaning. A product of type AmazonWishList is an Amazon item,
    ''' whose ID is its ASIN.
    ''' </summary>
    Public Enum ProductTypeIDEnum
        AmazonWishList = -100
    End Enum
End Namespace
