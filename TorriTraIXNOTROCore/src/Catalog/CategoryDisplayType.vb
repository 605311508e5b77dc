Namespace Catalog

    ''' <summary>
    ''' Determines how Category information is presented to the consumer
    ''' </summary>
    Public Enum CategoryDisplayType

        ''' <summary>
        ''' The content is built by inspecting subcategories and rendering 
        ''' summary information about each subcategory. In addition to the subcategory summaries,
        ''' the category contains available products that can be rendered as simple list probably with 
        ''' an accessory to view product details.
        ''' --- Could also be called Contents
        ''' </summary>
        Traditional = 0

        ''' <summary>
        ''' The category is filled with products only.
        ''' This renderer should accept number of rows and number of columns to determine the pagination.
        ''' --- Could also be called a Gallery
        ''' </summary>
        Products = 1

        ''' <summary>
        ''' The category ONLY contains subcategories. Short descriptions for the subcategories are always
        ''' rendered, and perhaps a limited number of featured items.
        ''' </summary>
        Categories = 2

    End Enum

End Namespace
