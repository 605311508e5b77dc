' Holds the settings of one catalog category as plain fields behind get/set properties, with no
' loading or saving of its own. Three read-only properties work out the layout size from
' DisplayType and the size fields: DisplayRows, DisplayColumns and PageSize each choose their
' values by DisplayType, so changing DisplayType alone changes all three. The class is marked
' Serializable and carries an XML type attribute, so it can be written out by both the binary and
' the XML serializers.
#Region " Imports "
Imports System
Imports System.Data.SqlClient
Imports TorriTra.IXNOTRO.DataLayer
#End Region

Namespace Catalog
    ''' <summary>
    ''' This class represents a catalog category.
    ''' </summary>
    <Serializable(), System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.shop.example/commerce2004/schemas/2004/05/17/Catalog/Category")> _
    Public Class Category
            
#Region "Property Declarations"
        ''' <summary>
        ''' A new Category reports ID -1 until one is assigned, and the setter stores any Integer
        ''' without checks.
        ''' </summary>
        Private _ID As Integer = -1
        ''' <summary>
        ''' ParentID defaults to 0, not to -1 as ID and the manufacturer, vendor and type IDs do.
        ''' </summary>
        Private _ParentID As Integer = 0
        Private _Name As String = String.Empty
        Private _Description As String = String.Empty
        ''' <summary>
        ''' A new category is in Grid mode, so PageSize starts at 3 × 2 = 6 from the grid defaults
        ''' below.
        ''' </summary>
        Private _DisplayType As CategoryDisplayType = CategoryDisplayType.Grid
        Private _SourceType As CategorySourceType = CategorySourceType.Manual
        Private _DisplaySortOrder As CategorySortOrder = CategorySortOrder.ProductName
        Private _SortOrder As Integer = 0
        ''' <summary>
        ''' GridColumns and GridRows feed only the Grid case of the derived properties; ListSize and
        ''' DetailListSize are read only in the List and DetailList cases.
        ''' </summary>
        Private _GridColumns As Integer = 3
        Private _GridRows As Integer = 2
        Private _ListSize As Integer = 10
        Private _DetailListSize As Integer = 5
        Private _MetaKeywords As String = String.Empty
        Private _MetaDescription As String = String.Empty
        Private _MetaTitle As String = String.Empty
        Private _ImageURL As String = String.Empty
        Private _BannerImageURL As String = String.Empty
        ''' <summary>
        ''' Both price bounds start at 0, and the setters store any Decimal as given.
        ''' </summary>
        Private _PriceRangeLow As Decimal = 0
        Private _PriceRangeHigh As Decimal = 0
        ''' <summary>
        ''' ManufacturerID, VendorID and TypeID start at -1, like ID.
        ''' </summary>
        Private _ManufacturerID As Integer = -1
        Private _VendorID As Integer = -1
        Private _TypeID As Integer = -1
        Private _ShowDescription As Boolean = True
        Private _LatestProductCount As Integer = 0
        Private _ShowTitle As Boolean = True
        Private _CustomPageOn As Boolean = False
        Private _CustomPageURL As String = String.Empty
        Private _CustomPageNewWindow As Boolean = False
        ''' <summary>
        ''' The two menu image fields have no initializer, so they hold Nothing rather than
        ''' String.Empty until set, and callers reading them must allow for Nothing.
        ''' </summary>
        Private _MenuOffImageURL As String
        Private _MenuOnImageURL As String
        ''' <summary>
        ''' CStr(0) yields the string "0", so FeaturedProductID starts as "0" rather than empty. It
        ''' is typed String, while the other IDs are Integer.
        ''' </summary>
        Private _FeaturedProductID As String = CStr(0)
        Private _ShowInTopMenu As Boolean = True
        Private _Hidden As Boolean = False

        Public Property ID() As Integer
            Get
                Return Me._ID
            End Get
            Set(ByVal Value As Integer)
                Me._ID = Value
            End Set
        End Property

        Public Property ParentID() As Integer
            Get
                Return Me._ParentID
            End Get
            Set(ByVal Value As Integer)
                Me._ParentID = Value
            End Set
        End Property

        Public Property Name() As String
            Get
                Return Me._Name
            End Get
            Set(ByVal Value As String)
                Me._Name = Value
            End Set
        End Property

        Public Property Description() As String
            Get
                Return Me._Description
            End Get
            Set(ByVal Value As String)
                Me._Description = Value
            End Set
        End Property

        Public Property DisplayType() As CategoryDisplayType
            Get
                Return Me._DisplayType
            End Get
            Set(ByVal Value As CategoryDisplayType)
                Me._DisplayType = Value
            End Set
        End Property

        ''' <summary>
        ''' Protected Friend limits access to this assembly and derived types. Because the XML
        ''' serializer writes only public members, DisplaySortOrder and SortOrder are left out of
        ''' XML output, though binary serialization still stores their fields.
        ''' </summary>
        Protected Friend Property DisplaySortOrder() As CategorySortOrder
            Get
                Return Me._DisplaySortOrder
            End Get
            Set(ByVal Value As CategorySortOrder)
                Me._DisplaySortOrder = Value
            End Set
        End Property

        Public Property SourceType() As CategorySourceType
            Get
                Return Me._SourceType
            End Get
            Set(ByVal Value As CategorySourceType)
                Me._SourceType = Value
            End Set
        End Property

        ''' <summary>
        ''' Same access as DisplaySortOrder, and the value is stored as given with no range check.
        ''' </summary>
        Protected Friend Property SortOrder() As Integer
            Get
                Return Me._SortOrder
            End Get
            Set(ByVal Value As Integer)
                Me._SortOrder = Value
            End Set
        End Property

        Public Property GridColumns() As Integer
            Get
                Return Me._GridColumns
            End Get
            Set(ByVal Value As Integer)
                Me._GridColumns = Value
            End Set
        End Property

        Public Property GridRows() As Integer
            Get
                Return Me._GridRows
            End Get
            Set(ByVal Value As Integer)
                Me._GridRows = Value
            End Set
        End Property

        Public Property ListSize() As Integer
            Get
                Return Me._ListSize
            End Get
            Set(ByVal Value As Integer)
                Me._ListSize = Value
            End Set
        End Property

        Public Property DetailListSize() As Integer
            Get
                Return Me._DetailListSize
            End Get
            Set(ByVal Value As Integer)
                Me._DetailListSize = Value
            End Set
        End Property

        Public Property MetaKeywords() As String
            Get
                Return Me._MetaKeywords
            End Get
            Set(ByVal Value As String)
                Me._MetaKeywords = Value
            End Set
        End Property

        Public Property MetaDescription() As String
            Get
                Return Me._MetaDescription
            End Get
            Set(ByVal Value As String)
                Me._MetaDescription = Value
            End Set
        End Property

        Public Property MetaTitle() As String
            Get
                Return Me._MetaTitle
            End Get
            Set(ByVal Value As String)
                Me._MetaTitle = Value
            End Set
        End Property

        Public Property ImageURL() As String
            Get
                Return Me._ImageURL
            End Get
            Set(ByVal Value As String)
                Me._ImageURL = Value
            End Set
        End Property

        Public Property BannerImageURL() As String
            Get
                Return Me._BannerImageURL
            End Get
            Set(ByVal Value As String)
                Me._BannerImageURL = Value
            End Set
        End Property

        Public Property PriceRangeLow() As Decimal
            Get
                Return Me._PriceRangeLow
            End Get
            Set(ByVal Value As Decimal)
                Me._PriceRangeLow = Value
            End Set
        End Property

        Public Property PriceRangeHigh() As Decimal
            Get
                Return Me._PriceRangeHigh
            End Get
            Set(ByVal Value As Decimal)
                Me._PriceRangeHigh = Value
            End Set
        End Property

        Public Property ManufacturerID() As Integer
            Get
                Return Me._ManufacturerID
            End Get
            Set(ByVal Value As Integer)
                Me._ManufacturerID = Value
            End Set
        End Property

        Public Property VendorID() As Integer
            Get
                Return Me._VendorID
            End Get
            Set(ByVal Value As Integer)
                Me._VendorID = Value
            End Set
        End Property

        Public Property TypeID() As Integer
            Get
                Return Me._TypeID
            End Get
            Set(ByVal Value As Integer)
                Me._TypeID = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns the row count for the current DisplayType: DetailListSize, GridRows or ListSize.
        ''' A value outside these three cases falls out of the Select with no Return, so the
        ''' property yields the Integer default of 0. Being read-only, it is not written by the XML
        ''' serializer.
        ''' </summary>
        Public ReadOnly Property DisplayRows() As Integer
            Get
                Select Case Me._DisplayType
                    Case CategoryDisplayType.DetailList
                        Return Me._DetailListSize
                    Case CategoryDisplayType.Grid
                        Return Me._GridRows
                    Case CategoryDisplayType.List
                        Return Me._ListSize
                End Select
            End Get
        End Property

        ''' <summary>
        ''' In Grid mode the column count is GridColumns, and both list modes show one column. So
        ''' DisplayRows × DisplayColumns matches PageSize in every listed case; with the grid
        ''' defaults that is 2 × 3 = 6.
        ''' </summary>
        Public ReadOnly Property DisplayColumns() As Integer
            Get
                Select Case Me._DisplayType
                    Case CategoryDisplayType.Grid
                        Return Me._GridColumns
                    Case CategoryDisplayType.DetailList
                        Return 1
                    Case CategoryDisplayType.List
                        Return 1
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Gives the total items per page, worked out fresh on each read. With the defaults, Grid
        ''' gives 3 × 2 = 6, List gives 10 and DetailList gives 5. Like the other derived
        ''' properties, it returns 0 for any other DisplayType.
        ''' </summary>
        Public ReadOnly Property PageSize() As Integer
            Get
                Select Case Me._DisplayType
                    Case CategoryDisplayType.Grid
                        ' No setter checks its value, so a GridColumns or GridRows of 0 makes the
                        ' Grid page size 0, and a negative one gives a negative size.
                        Return Me._GridColumns * Me._GridRows
                    Case CategoryDisplayType.List
                        Return Me._ListSize
                    Case CategoryDisplayType.DetailList
                        Return Me._DetailListSize
                End Select
            End Get
        End Property

        Public Property ShowDescription() As Boolean
            Get
                Return _ShowDescription
            End Get
            Set(ByVal Value As Boolean)
                _ShowDescription = Value
            End Set
        End Property

        Public Property ShowTitle() As Boolean
            Get
                Return _ShowTitle
            End Get
            Set(ByVal Value As Boolean)
                _ShowTitle = Value
            End Set
        End Property

        Public Property LatestProductCount() As Integer
            Get
                Return _LatestProductCount
            End Get
            Set(ByVal Value As Integer)
                _LatestProductCount = Value
            End Set
        End Property

        Public Property CustomPageOn() As Boolean
            Get
                Return _CustomPageOn
            End Get
            Set(ByVal Value As Boolean)
                _CustomPageOn = Value
            End Set
        End Property

        Public Property CustomPageURL() As String
            Get
                Return _CustomPageURL
            End Get
            Set(ByVal Value As String)
                ' The lower-case value is the same identifier as the Value parameter, since Visual
                ' Basic names are not case-sensitive.
                _CustomPageURL = value
            End Set
        End Property
        ''' <summary>
        ''' The property name differs from its backing field _CustomPageNewWindow, and the XML
        ''' element name follows the property name.
        ''' </summary>
        Public Property CustomPageOpenInNewWindow() As Boolean
            Get
                Return _CustomPageNewWindow
            End Get
            Set(ByVal Value As Boolean)
                _CustomPageNewWindow = value
            End Set
        End Property
        Public Property MenuOffImageURL() As String
            Get
                Return _MenuOffImageURL
            End Get
            Set(ByVal Value As String)
                _MenuOffImageURL = value
            End Set
        End Property
        Public Property MenuOnImageURL() As String
            Get
                Return _MenuOnImageURL
            End Get
            Set(ByVal Value As String)
                _MenuOnImageURL = value
            End Set
        End Property
        Public Property FeaturedProductID() As String
            Get
                Return _FeaturedProductID
            End Get
            Set(ByVal Value As String)
                _FeaturedProductID = value
            End Set
        End Property

        Public Property ShowInTopMenu() As Boolean
            Get
                Return _ShowInTopMenu
            End Get
            Set(ByVal Value As Boolean)
                _ShowInTopMenu = value
            End Set
        End Property

        ''' <summary>
        ''' Hidden defaults to False. The CategoryList control drops rows whose Hidden column is 1,
        ''' but it filters DataSet rows, not Category objects.
        ''' </summary>
        Public Property Hidden() As Boolean
            Get
                Return _Hidden
            End Get
            Set(ByVal Value As Boolean)
                _Hidden = Value
            End Set
        End Property

#End Region


    End Class

End Namespace
