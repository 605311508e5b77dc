' Represents one discount sale: which products it picks (the whole store, listed categories or
' listed products), how it changes a price, and the UTC window in which it is active. Load, Save,
' Update and Delete go through a DataFunctions instance built in the constructor from the
' configured connection string. Load fills the category and product lists, and Save and Update
' never write them. ApplyToProduct checks the window and the target, rewrites the product's
' SitePrice in place, and returns whether the sale matched.
Option Explicit On 


Imports TorriTra.IXNOTRO.DataLayer
Imports TorriTra.Utilities
Imports TorriTra.IXNOTRO.Core.Catalog
Imports System.Xml.Serialization

Namespace Discounting

    <Serializable(), XmlTypeAttribute(Namespace:="http://schemas.store.example/2004/05/17/Discounting/Sale")> _
    Public Class Sale

#Region " Member Variables "

        ''' <summary>
        ''' Created once per instance in the constructor and used by every database method.
        ''' </summary>
        Private _Data As DataFunctions
        Private _id As Integer
        Private _SaleType As SaleType
        Private _DiscountType As SaleDiscountType
        Private _AllowSaleBelowCost As Boolean
        Private _Amount As Decimal
        ''' <summary>
        ''' Start and end are held in UTC. StartDate and EndDate convert on the way in and out,
        ''' while the UTC properties pass the value through unchanged.
        ''' </summary>
        Private _StartDate As Date
        Private _EndDate As Date

        ''' <summary>
        ''' Filled only by Load, from the second and third result tables; Nothing until then.
        ''' </summary>
        Private _Categories As SaleAppliesInfo()
        Private _Products As SaleAppliesInfo()

#End Region


#Region " Public Properties "

        Public ReadOnly Property ID() As Integer
            Get
                Return _id
            End Get
        End Property

        Public Property SaleType() As SaleType
            Get
                Return _SaleType
            End Get
            Set(ByVal Value As SaleType)
                _SaleType = Value
            End Set
        End Property

        Public Property DiscountType() As SaleDiscountType
            Get
                Return _DiscountType
            End Get
            Set(ByVal Value As SaleDiscountType)
                _DiscountType = Value
            End Set
        End Property

        Public Property AllowSaleBelowCost() As Boolean
            Get
                Return _AllowSaleBelowCost
            End Get
            Set(ByVal Value As Boolean)
                _AllowSaleBelowCost = Value
            End Set
        End Property

        Public Property Amount() As Decimal
            Get
                Return _Amount
            End Get
            Set(ByVal Value As Decimal)
                _Amount = Value
            End Set
        End Property

        <XmlElement(ElementName:="StartDate", IsNullable:=False, Form:=Xml.Schema.XmlSchemaForm.Qualified, DataType:="dateTime")> _
        Public Property StartDate() As Date
            Get
                ' The public date is in local time. XmlSerializer uses this property, so
                ' serialized sales carry local times while storage and ApplyToProduct use UTC.
                Return _StartDate.ToLocalTime
            End Get
            Set(ByVal Value As Date)
                _StartDate = Value.ToUniversalTime
            End Set
        End Property
        ''' <summary>
        ''' Excluded from XML so the date is serialized once, through StartDate.
        ''' </summary>
        <Xml.Serialization.XmlIgnore()> _
        Public Property StartDateUTC() As DateTime
            Get
                Return _StartDate
            End Get
            Set(ByVal value As DateTime)
                _StartDate = value
            End Set
        End Property

        <XmlElement(ElementName:="EndDate", IsNullable:=False, Form:=Xml.Schema.XmlSchemaForm.Qualified, DataType:="dateTime")> _
        Public Property EndDate() As Date
            Get
                Return _EndDate.ToLocalTime
            End Get
            Set(ByVal Value As Date)
                _EndDate = Value.ToUniversalTime
            End Set
        End Property
        <Xml.Serialization.XmlIgnore()> _
        Public Property EndDateUTC() As DateTime
            Get
                Return _EndDate
            End Get
            Set(ByVal value As DateTime)
                _EndDate = value
            End Set
        End Property

        Public ReadOnly Property Categories() As SaleAppliesInfo()
            Get
                Return _Categories
            End Get
        End Property

        Public ReadOnly Property Products() As SaleAppliesInfo()
            Get
                Return _Products
            End Get
        End Property

#End Region


#Region " Public Methods "

        ''' <summary>
        ''' Constructor.  
        ''' </summary>
        Public Sub New()
            ' Constructor.  
            _id = -1
            ' The defaults are a whole-store sale, a percentage off the site price, an amount of
            ' 0, and a window that starts and ends at construction time. A new sale is therefore
            ' inactive until its dates are set.
            _SaleType = TorriTra.IXNOTRO.Core.Discounting.SaleType.WholeStore
            _DiscountType = SaleDiscountType.PercentageOffSitePrice
            _AllowSaleBelowCost = False
            _Amount = 0
            _StartDate = System.DateTime.UtcNow
            _EndDate = System.DateTime.UtcNow
            _Data = New DataFunctions(WebAppSettings.ConnectionString)
        End Sub


        ''' <summary>
        ''' Loads the sale from the database.
        ''' </summary>
        ''' <param name="loadID">ID of the Sale row to load.</param>
        ''' <returns>True if the sale row was found.</returns>
        Public Function Load(ByVal loadID As Integer) As Boolean
            ' Returns True only when the first table has a row; the category and product tables
            ' are still read when it does not.
            Dim bResult As Boolean = False

            Dim ds As DataSet = _Data.Sale_Load(loadID)

            If Not ds Is Nothing Then

                If (ds.Tables.Count > 0) Then
                    If (ds.Tables(0).Rows.Count > 0) Then
                        With ds.Tables(0).Rows(0)
                            _id = CInt(.Item("id"))
                            _SaleType = CType(CInt(.Item("SaleType")), TorriTra.IXNOTRO.Core.Discounting.SaleType)
                            _DiscountType = CType(CInt(.Item("DiscountType")), TorriTra.IXNOTRO.Core.Discounting.SaleDiscountType)
                            ' AllowSaleBelowCost is held as an integer, 1 for True. This file does
                            ' not use Option Strict, so the Object column compares to 1 directly.
                            If (.Item("AllowSaleBelowCost") = 1) Then
                                _AllowSaleBelowCost = True
                            Else
                                _AllowSaleBelowCost = False
                            End If
                            _Amount = CDec(.Item("Amount"))
                            ' Dates are assigned straight to the UTC fields, matching what Save
                            ' and Update write.
                            _StartDate = CDate(.Item("StartDate"))
                            _EndDate = CDate(.Item("EndDate"))
                        End With
                        bResult = True
                    End If
                End If

                Dim i As Integer

                If (ds.Tables.Count > 1) Then
                    ' ReDim to Count - 1 sizes the array to the row count; zero rows give an empty
                    ' array, not Nothing.
                    ReDim _Categories(ds.Tables(1).Rows.Count - 1)

                    Dim catDataRow As New SaleAppliesInfo

                    For i = 0 To ds.Tables(1).Rows.Count - 1
                        catDataRow.ID = CStr(ds.Tables(1).Rows(i).Item("ID"))
                        catDataRow.Name = CStr(ds.Tables(1).Rows(i).Item("Name"))
                        _Categories(i) = catDataRow
                        ' A new instance is made after each row is stored, so the next row is not
                        ' written into the entry just kept.
                        catDataRow = New SaleAppliesInfo
                    Next
                End If

                If (ds.Tables.Count > 2) Then
                    ReDim _Products(ds.Tables(2).Rows.Count - 1)

                    Dim productDataRow As New SaleAppliesInfo

                    For i = 0 To ds.Tables(2).Rows.Count - 1
                        productDataRow.ID = CStr(ds.Tables(2).Rows(i).Item("ID"))
                        ' Product rows take Name from the ProductName column, where category rows
                        ' use Name.
                        productDataRow.Name = CStr(ds.Tables(2).Rows(i).Item("ProductName"))
                        _Products(i) = productDataRow
                        productDataRow = New SaleAppliesInfo
                    Next
                End If

            End If

            ds = Nothing

            Return bResult
        End Function


        ''' <summary>
        ''' Inserts a new sale row without its category or product lists. A returned ID above 0
        ''' becomes this sale's ID and yields True. Otherwise the failure is logged and False is
        ''' returned with the ID unchanged.
        ''' </summary>
        Public Function Save() As Boolean

            Dim bResult As Boolean = False
            Dim nAllowBTC As Integer = 0
            Dim newID As Integer = -1

            If _AllowSaleBelowCost Then nAllowBTC = 1

            newID = _Data.Sale_Save(CInt(_SaleType), CInt(_DiscountType), nAllowBTC, _Amount, _
                    _StartDate, _EndDate)
            If newID > 0 Then
                _id = newID
                bResult = True
            Else
                EventLog.LogEvent("Sale_Save", "Could not save!")
                newID = -1
            End If

            Return bResult
        End Function


        Public Function Update() As Boolean
            Dim nAllowBTC As Integer = 0

            If _AllowSaleBelowCost Then nAllowBTC = 1

            ' Writes the same fields as Save against the current ID; for a sale never saved or
            ' loaded that ID is -1.
            Return _Data.Sale_Update(_id, CInt(_SaleType), CInt(_DiscountType), nAllowBTC, _Amount, _
                    _StartDate, _EndDate)

        End Function


        ''' <summary>
        ''' Deletes by the given ID, not this instance's ID, so any instance can remove any sale.
        ''' </summary>
        Public Function Delete(ByVal deleteID As Integer) As Boolean
            Return _Data.Sale_Delete(deleteID)
        End Function


        Public Function AllToDataTable() As DataTable

            Return _Data.Sale_GetAll()

        End Function


        ''' <summary>
        ''' Returns True and reprices p only when the current UTC time lies inside the inclusive
        ''' window and the sale targets p. Outside the window, p is left unchanged and False is
        ''' returned.
        ''' </summary>
        Public Function ApplyToProduct(ByVal p As Product) As Boolean

            Dim appliesTC As Boolean = True
            Dim appliesIt As Boolean
            Dim timeNow As DateTime = System.DateTime.UtcNow

            ' Both bounds are inclusive and compared in UTC, the form in which the fields are
            ' held.
            If (timeNow >= _StartDate And timeNow <= _EndDate) Then

                appliesIt = False

                Select Case _SaleType
                    Case Discounting.SaleType.WholeStore
                        appliesIt = True

                    Case Discounting.SaleType.Categories
                        ' A category sale matches when any of the product's category IDs equals
                        ' any listed category ID, compared as strings; with no loaded categories
                        ' it never matches.
                        Dim categories As DataTable = CatalogServices.Products.GetCategories(p.ID)
                        If Not _Categories Is Nothing AndAlso Not categories Is Nothing Then
                            Dim i, j As Integer

                            For i = 0 To _Categories.Length - 1
                                For j = 0 To categories.Rows.Count - 1
                                    If _Categories(i).ID = CStr(categories.Rows(j).Item("ID")) Then
                                        appliesIt = True
                                    End If
                                Next
                            Next
                        End If

                    Case Discounting.SaleType.Products
                        If Not _Products Is Nothing Then
                            Dim i As Integer

                            For i = 0 To _Products.Length - 1
                                If _Products(i).ID = p.ID Then
                                    appliesIt = True
                                End If
                            Next
                        End If
                End Select

                If (appliesIt) Then
                    ' A missing list price (0 or less) is replaced by the current site price
                    ' before discounting, and that change stays on p.
                    If (p.ListPrice <= 0) Then
                        p.ListPrice = p.SitePrice
                    End If
                    ' Example: with SitePrice 50 and Amount 20, PercentageOffSitePrice gives 50 -
                    ' (20 / 100 * 50) = 40, and DollarOffSitePrice gives 30.
                    Select Case DiscountType
                        Case Discounting.SaleDiscountType.DollarAboveCost
                            p.SitePrice = p.SiteCost + Amount
                        Case Discounting.SaleDiscountType.DollarOffListPrice
                            p.SitePrice = p.ListPrice - Amount
                        Case Discounting.SaleDiscountType.DollarOffSitePrice
                            p.SitePrice = p.SitePrice - Amount
                        Case Discounting.SaleDiscountType.PercentageAboveCost
                            ' With SiteCost 10 and Amount 25, PercentageAboveCost gives 10 + 2.5 =
                            ' 12.5, whatever the old site price was.
                            p.SitePrice = p.SiteCost + (Amount / 100 * p.SiteCost)
                        Case Discounting.SaleDiscountType.PercentageOffListPrice
                            p.SitePrice = p.ListPrice - (Amount / 100 * p.ListPrice)
                        Case Discounting.SaleDiscountType.PercentageOffSitePrice
                            p.SitePrice = p.SitePrice - (Amount / 100 * p.SitePrice)
                    End Select

                End If

                ' The cost floor runs only when the sale matched this product; the zero floor runs
                ' whenever the sale is active. The cost floor runs first, then the zero floor.
                ' With AllowSaleBelowCost on, 8 - 10 gives -2, which is raised to 0.
                If appliesIt AndAlso Not AllowSaleBelowCost Then
                    If p.SitePrice < p.SiteCost Then
                        p.SitePrice = p.SiteCost
                    End If
                End If

                If p.SitePrice < 0 Then
                    p.SitePrice = 0
                End If
            End If

            ' False when outside the window or when no target matched.
            Return appliesIt
        End Function


#End Region

    End Class

End Namespace
