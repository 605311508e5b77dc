' Provides static service classes for the catalog: product properties and their choices, product
' types, products, product choices and their items, images, inventory keys, reviews, volume
' discounts, categories and downloadable files. Almost every method opens a DataFunctions object
' on WebAppSettings.ConnectionString, makes one data call, disposes it, and then either returns
' the raw DataTable or DataSet or copies its row into a catalog object. Products.GetProduct keeps
' loaded products in the ASP.NET cache under "ProductCache" plus the product ID, and
' Products.Update and Products.Delete remove that entry first. Moving an item up or down re-reads
' the ordered list and swaps its SortOrder with the neighbouring row. The inventory adjustment
' methods end by reloading the product, re-evaluating its stock status and writing it back.
Imports System.Text
Imports TorriTra.IXNOTRO.Core.Catalog
Imports TorriTra.IXNOTRO.Core.Exceptions
Imports TorriTra.IXNOTRO.DataLayer
Imports System.Web.Caching
Imports System.Web

'************************************************************************
' CatalougServices (Product and Category Management)
'************************************************************************
Public NotInheritable Class CatalogServices

    '************************************************************************
    ' Private ProductCatalog version constructor. Makes class non-creatable.
    '************************************************************************
    Private Sub New()
        'Do not remove
    End Sub


    ''' <summary>
    ''' Groups the Shared functions for product property definitions and the ordered multiple-choice
    ''' options that belong to a property. The private constructor below means the class is never
    ''' instantiated; callers use CatalogServices.ProductProperties.Method directly.
    ''' </summary>
    Public NotInheritable Class ProductProperties

        Private Sub New()
        End Sub

        '************************************************************************
        ' returns a collection of Product Properties
        '************************************************************************
        Public Shared Function ListProductProperties() As DataTable
            ' Returns the ProductProperty_GetAll table unchanged. No filtering or sorting is done
            ' here, so column names and row order are whatever the data layer supplies.
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim dt As DataTable
            dt = PF.ProductProperty_GetAll()
            ' The data object is disposed as soon as its one call returns, and the returned table
            ' is still used afterwards. Most methods in this file follow the same open, call,
            ' dispose pattern, so no connection stays open between calls.
            PF.Dispose()
            PF = Nothing
            Return dt
        End Function

        ' ************************************************************
        ' Creates a new ProductProperty. 
        ' Creates the minimum value ProductProperty with a predefined name and DB defaults
        'Returns the ID of the created product property
        '************************************************************
        Public Shared Function CreateNewProductProperty(ByVal newType As ProductPropertyType) As Integer
            ' Builds the smallest valid property. Both names get a placeholder and both display
            ' flags are turned on. DefaultValue and CultureCode keep whatever a new
            ' ProductProperty starts with.
            Dim requestProperty As New ProductProperty
            requestProperty.TypeCode = newType
            requestProperty.PropertyName = "New Property"
            requestProperty.DisplayName = "New Property"
            requestProperty.DisplayOnSite = True
            requestProperty.DisplayToDropShipper = True
            ' SaveProductProperty always inserts a row. On success it writes the new key back into
            ' requestProperty.ID, which is the value this overload returns.
            If CatalogServices.ProductProperties.SaveProductProperty(requestProperty) Then
                Return requestProperty.ID
            End If
            ' This overload reports failure by throwing, while the ByRef overload below returns
            ' Nothing. Callers have to handle the two overloads differently.
            Throw New GarbeTorCreateObjectException("Couldn't create new Product Property")
        End Function

        ''' <summary>
        ''' Saves a property that the caller has already filled in. Because SaveProductProperty
        ''' never sends an ID, any ID already on p is replaced by the newly inserted key. The same
        ''' instance is returned, or Nothing if the insert gave no positive key.
        ''' </summary>
        Public Shared Function CreateNewProductProperty(ByRef p As ProductProperty) As ProductProperty

            ' save the item
            If CatalogServices.ProductProperties.SaveProductProperty(p) Then
                ' return the property
                Return p
            End If
            ' if it got this far something went wrong
            Return Nothing
        End Function
        '************************************************************************
        ' the find function for ProductProperty
        ' returns a simgle ProductProperty object if found else null
        ' relies on  store procedure ProductProperty_Load
        '************************************************************************
        Public Shared Function GetProperty(ByVal propertyID As Integer) As ProductProperty
            ' The result object is created before the lookup. When ProductProperty_Load returns no
            ' row, this blank instance is returned with only its default field values instead of
            ' Nothing.
            Dim newProperty As New ProductProperty
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim dt As DataTable
            dt = PF.ProductProperty_Load(propertyID)
            PF.Dispose()
            PF = Nothing
            If (dt IsNot Nothing) AndAlso (dt.Rows.Count > 0) Then
                With dt.Rows(0)
                    newProperty.ID = CType(.Item("ID"), Integer)
                    newProperty.PropertyName = CType(.Item("PropertyName"), String)
                    newProperty.DisplayName = CType(.Item("DisplayName"), String)
                    ' Flags are stored as numbers. Convert.ToInt32 followed by a comparison with 1
                    ' turns exactly 1 into True; 0 or any other number becomes False.
                    If Convert.ToInt32(.Item("DisplayOnSite")) = 1 Then
                        newProperty.DisplayOnSite = True
                    Else
                        newProperty.DisplayOnSite = False
                    End If
                    If Convert.ToInt32(.Item("DisplayToDropShipper")) = 1 Then
                        newProperty.DisplayToDropShipper = True
                    Else
                        newProperty.DisplayToDropShipper = False
                    End If
                    ' TypeCode holds the numeric enum value. It is cast straight to
                    ' ProductPropertyType without any range check.
                    newProperty.TypeCode = CType(.Item("TypeCode"), ProductPropertyType)
                    newProperty.DefaultValue = CType(.Item("DefaultValue"), String)
                    newProperty.CultureCode = CType(.Item("CultureCode"), String)
                End With
            End If
            Return newProperty
        End Function

        ''' <summary>
        ''' The name comparison is done entirely by ProductProperty_Exists. This method only
        ''' forwards the requested name and returns the Boolean it gets back.
        ''' </summary>
        Public Shared Function PropertyNameExists(ByVal requestedName As String) As Boolean
            Dim exists As Boolean = False
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            exists = PF.ProductProperty_Exists(requestedName)
            PF.Dispose()
            PF = Nothing
            Return exists
        End Function

        '************************************************************************
        ' Just saves the ProductProperty object to the DB, no validation is performed.
        '************************************************************************
        Private Shared Function SaveProductProperty(ByRef p As ProductProperty) As Boolean
            ' Insert-only save. p.ID is not passed to ProductProperty_Save, so every call creates
            ' a new row. That is why CopyProductProperty can reuse a loaded object to make a
            ' duplicate.
            Dim success As Boolean = False
            Dim id As Integer
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            id = PF.ProductProperty_Save( _
            p.PropertyName, _
            p.DisplayName, _
            p.DisplayOnSite, _
            p.DisplayToDropShipper, _
            CType(p.TypeCode, ProductPropertyType), _
            p.DefaultValue, _
            p.CultureCode)
            PF.Dispose()
            PF = Nothing
            ' The data layer signals failure with a key of zero or less. In that case p.ID is left
            ' untouched and False is returned.
            If (id > 0) Then
                p.ID = id
                success = True
            Else
                success = False
            End If
            Return success
        End Function

        '************************************************************************
        ' this function should receive a Loaded ProductProperty and rewrite it's
        ' values to the DB.  If the ProductProperty is not valid, it should
        ' return False, else it should return True
        ' relies on  store procedure ProductProperty_Update
        '************************************************************************
        Public Shared Function UpdateProperty(ByVal p As ProductProperty) As Boolean
            ' Overwrites the row that p.ID identifies with every field of p. No checks are made
            ' here, so the result is exactly the Boolean from ProductProperty_Update.
            Dim success As Boolean = False
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            success = PF.ProductProperty_Update( _
            p.ID, _
            p.PropertyName, _
            p.DisplayName, _
            p.DisplayOnSite, _
            p.DisplayToDropShipper, _
            CType(p.TypeCode, ProductPropertyType), _
            p.DefaultValue, _
            p.CultureCode)
            PF.Dispose()
            PF = Nothing
            Return success
        End Function

        '************************************************************************
        ' deletes the ProductProperty with the given primary key
        ' relies on  store procedure ProductProperty_Delete
        '************************************************************************
        Public Shared Function DeleteProperty(ByVal p As ProductProperty) As Boolean
            ' Forwards only the key. No other field of p is used.
            Return DeleteProperty(p.ID)
        End Function

        ''' <summary>
        ''' Deletes by primary key through ProductProperty_Delete and returns its result unchanged.
        ''' </summary>
        Public Shared Function DeleteProperty(ByVal propertyID As Integer) As Boolean
            Dim success As Boolean = False
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            success = PF.ProductProperty_Delete(propertyID)
            PF.Dispose()
            PF = Nothing
            Return success
        End Function


        '************************************************************************
        ' copies the ProductProperty
        ' returns the ID of the new copy
        ' returns -1 if could not copy
        ' relies on   CatalogServices.ProductProperties.GetProperty() 
        ' and         CatalogServices.ProductProperties.SaveProductProperty() 
        '************************************************************************
        Public Shared Function CopyProductProperty(ByVal propertyID As Integer) As Integer
            ' Duplicates a property by loading it, changing only PropertyName and inserting it
            ' again. For example, a property named "Color" produces a new row named "Color (2)",
            ' and copying that copy gives "Color (2) (2)". DisplayName and all other fields are
            ' copied as they are. The new key comes back from the insert, or -1 if the save fails.
            Dim p As New ProductProperty
            p = CatalogServices.ProductProperties.GetProperty(propertyID)
            If p IsNot Nothing Then
                ' The name is changed in memory before the insert, so the source row in the
                ' database keeps its original name.
                p.PropertyName = p.PropertyName + " (2)"
                If CatalogServices.ProductProperties.SaveProductProperty(p) Then
                    Return p.ID
                End If
                Return -1
            End If
            p = Nothing
            Return -1
        End Function

        '****************************************************************
        ' translates the private ProductPropertyType type
        ' to a friendly name for the UI
        '****************************************************************
        Public Shared Function TranslateProductPropertyTypeCodeToString(ByVal typeCode As ProductPropertyType) As String
            ' Maps each of the five known ProductPropertyType values to its label for the UI.
            Select Case typeCode
                Case ProductPropertyType.CurrencyField
                    Return ("Currency")
                Case ProductPropertyType.DateField
                    Return ("Date")
                Case ProductPropertyType.MultipleChoiceField
                    Return ("Multiple Choice")
                Case ProductPropertyType.TextField
                    Return ("Text Block")
                Case ProductPropertyType.HyperLink
                    Return "Hyperlink"
                ' An unlisted value falls out of the Select and the function ends with no Return,
                ' so the caller receives Nothing rather than a string.
                Case Else

            End Select
        End Function

        '************************************************************************
        ' returns product choice options based on id according to sort order
        '************************************************************************
        Public Shared Function GetChoices(ByVal propertyID As Integer) As DataTable
            ' The data layer takes the property key as a string, so the integer is converted with
            ' CStr. AddChoice and both Move methods read the ID and SortOrder columns of this
            ' table, and they rely on the rows arriving in ascending SortOrder.
            Dim DF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim dt As DataTable
            dt = DF.ProductProperty_GetChoices(CStr(propertyID))
            DF.Dispose()
            DF = Nothing
            Return dt
        End Function

        ''' <summary>
        ''' Convenience overload that forwards p.ID. p is taken ByRef but is not changed.
        ''' </summary>
        Public Shared Function GetChoices(ByRef p As ProductProperty) As DataTable
            Return ProductProperties.GetChoices(p.ID)
        End Function

        ''' <summary>
        ''' Appends a choice after the current last one. The new position is the SortOrder of the
        ''' last row plus one, or 1 when there are no rows. For example, rows ordered 1, 2, 5 give
        ''' 6. Because it reads the last row rather than searching for the maximum, this depends on
        ''' GetChoices returning the rows in ascending SortOrder.
        ''' </summary>
        Public Shared Function AddChoice(ByVal propertyID As Integer, ByVal choiceName As String) As Boolean
            Dim success As Boolean = False
            Dim newSortOrder As Integer = 1
            Dim dt As New DataTable
            dt = ProductProperties.GetChoices(propertyID)
            If dt.Rows.Count > 0 Then
                newSortOrder = CInt(dt.Rows(dt.Rows.Count - 1).Item("SortOrder"))
                newSortOrder += 1
            End If

            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            success = PF.ProductProperty_AddChoice(propertyID, choiceName, newSortOrder)
            PF.Dispose()
            PF = Nothing
            Return success
        End Function

        Public Shared Function AddChoice(ByRef p As ProductProperty, ByVal choiceName As String) As Boolean
            Return AddChoice(p.ID, choiceName)
        End Function

        ''' <summary>
        ''' Removes one choice by its key. The remaining choices keep their SortOrder values, so
        ''' gaps can appear, and AddChoice still appends after whichever row comes last.
        ''' </summary>
        Public Shared Function DeleteChoice(ByVal choiceID As Integer) As Boolean
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim success As Boolean

            success = PF.ProductProperty_DeleteChoice(choiceID)
            PF.Dispose()
            PF = Nothing

            Return success
        End Function

        ''' <summary>
        ''' Moves a choice one place earlier by swapping SortOrder values with the row immediately
        ''' before it. For example, with A(1), B(2), C(3), moving C up leaves B at 3 and C at 2.
        ''' </summary>
        Public Shared Function MoveChoiceUp(ByVal propertyID As Integer, ByVal choiceID As Integer) As Boolean
            Dim success As Boolean = False
            Dim dt As New DataTable
            dt = ProductProperties.GetChoices(propertyID)

            ' No table means there is nothing to reorder, so False is returned without writing
            ' anything.
            If dt Is Nothing Then
                Return False
            End If


            Dim currentSortOrder As Integer = 0
            Dim upperID As Integer = 0
            Dim upperSortOrder As Integer = 0
            Dim foundTarget As Boolean = False

            Dim dr As DataRow
            Dim idx As Integer
            For idx = 0 To dt.Rows.Count - 1
                dr = dt.Rows(idx)

                ' The row value is an Object compared with an Integer through late binding. The
                ' comparison works for numeric ID columns.
                If dr.Item("id") = choiceID Then
                    currentSortOrder = CInt(dr.Item("SortOrder"))
                    foundTarget = True
                Else
                    ' Predecessor values are recorded only until the target is found, so upperID
                    ' ends up as the row directly above the target, not a later one.
                    If foundTarget = False Then
                        upperSortOrder = CInt(dr.Item("SortOrder"))
                        upperID = CInt(dr.Item("ID"))
                    End If
                End If
            Next

            If foundTarget = True Then
                If dt.Rows.Count > 1 Then
                    ' Two separate writes exchange the two positions. Both calls always run,
                    ' because And evaluates both sides, and success stays True only if both
                    ' updates report True.
                    success = UpdateChoiceSortOrder(upperID, currentSortOrder)
                    success = UpdateChoiceSortOrder(choiceID, upperSortOrder) And success
                End If
            End If

            Return success
        End Function

        ''' <summary>
        ''' Moves a choice one place later by swapping SortOrder values with the next row. For
        ''' example, with A(1), B(2), C(3), moving A down leaves A at 2 and B at 1.
        ''' </summary>
        Public Shared Function MoveChoiceDown(ByVal propertyID As Integer, ByVal choiceID As Integer) As Boolean
            Dim success As Boolean = False
            Dim dt As New DataTable
            dt = ProductProperties.GetChoices(propertyID)
            If dt Is Nothing Then
                Return False
            End If
            Dim thisSortOrder As Integer = 0
            Dim lowerSortOrder As Integer = 0
            Dim lowerChoiceID As Integer = 0
            Dim foundTarget As Boolean = False
            Dim getNext As Boolean = False
            Dim dr As DataRow
            Dim idx As Integer
            For idx = 0 To dt.Rows.Count - 1
                dr = dt.Rows(idx)
                ' getNext is set when the target row is seen, so the next pass through the loop
                ' captures the row directly after it. Here foundTarget means that a successor
                ' exists, not that the target itself was found.
                If getNext = True Then
                    lowerChoiceID = CInt(dr.Item("id"))
                    lowerSortOrder = CInt(dr.Item("SortOrder"))
                    getNext = False
                    foundTarget = True
                End If
                If dr.Item("id") = choiceID Then
                    thisSortOrder = CInt(dr.Item("SortOrder"))
                    getNext = True
                End If
            Next
            ' The last row never sets foundTarget, so moving the bottom choice down returns False
            ' with no writes.
            If (foundTarget = True) AndAlso (dt.Rows.Count > 1) Then
                success = UpdateChoiceSortOrder(choiceID, lowerSortOrder)
                success = UpdateChoiceSortOrder(lowerChoiceID, thisSortOrder) And success
            End If
            Return success
        End Function
        '************************************************************************
        ' updates the sort order of the choice with the given primary key
        '************************************************************************
        Private Shared Function UpdateChoiceSortOrder(ByVal choiceID As Integer, ByVal sortOrder As Integer) As Boolean
            Dim success As Boolean = False
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            success = PF.ProductProperty_UpdateChoiceSortOrder(choiceID, sortOrder)
            PF.Dispose()
            PF = Nothing
            Return success
        End Function



    End Class

    '************************************************************************
    ' class to hold the ProductServices functions
    '
    '
    '************************************************************************
    Public NotInheritable Class ProductTypes

        ''' <summary>
        ''' Private constructor so that ProductTypes is used only through its Shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        '************************************************************************
        ' the find function for ProductType
        ' returns a simgle ProductType object if found else null
        ' relies on  store procedure ProductType_Load
        '************************************************************************
        Public Shared Function GetProductType(ByVal typeID As Integer) As ProductType
            ' Only ID and ProductTypeName are loaded. When no row exists, a new blank ProductType
            ' is returned instead of Nothing.
            Dim newType As New ProductType
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim dt As DataTable
            dt = PF.ProductType_Load(typeID)
            PF.Dispose()
            PF = Nothing
            If (dt IsNot Nothing) AndAlso (dt.Rows.Count > 0) Then
                With dt.Rows(0)
                    newType.ID = CType(.Item("ID"), Integer)
                    newType.ProductTypeName = CType(.Item("ProductTypeName"), String)
                End With
            End If
            Return newType
        End Function


        '************************************************************************
        ' returns a collection of Product Types
        ' relies on  store procedure ListProductTypes
        '************************************************************************
        Public Shared Function ListProductTypes() As DataTable
            ' Returns the raw ProductType_GetAll table.
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim dt As DataTable
            dt = PF.ProductType_GetAll()
            PF.Dispose()
            PF = Nothing
            Return dt
        End Function

        '************************************************************************
        ' creates a new ProductType and returns it
        ' returns null if cannot create item
        '
        ' relies on function SaveProductType(ByRef c As Catalog.ProductType) As Boolean
        '************************************************************************
        Public Shared Function CreateNewProductType() As ProductType
            ' Uses the placeholder name "New Product Type" and the same creation path as the named
            ' overload.
            Return CreateNewProductType("New Product Type")
        End Function

        Public Shared Function CreateNewProductType(ByVal newTypeName As String) As ProductType
            Dim requestType As New ProductType
            ' -1 marks the object as not yet saved. A successful SaveProductType replaces it with
            ' the real key. If the save fails, Nothing is returned, so the -1 object is never
            ' handed back.
            requestType.ID = -1
            requestType.ProductTypeName = newTypeName
            If CatalogServices.ProductTypes.SaveProductType(requestType) Then
                Return requestType
            End If
            ' if it got this far something went wrong
            Return Nothing
        End Function

        ''' <summary>
        ''' Inserts pt as a new type. SaveProductType sends only the name, so whatever ID pt had is
        ''' replaced by the new key. Returns pt itself, or Nothing.
        ''' </summary>
        Public Shared Function CreateNewProductType(ByVal pt As ProductType) As ProductType

            ' save the item
            If CatalogServices.ProductTypes.SaveProductType(pt) Then
                ' return the ProductType
                Return pt
            End If
            ' if it got this far something went wrong
            Return Nothing
        End Function

        ''' <summary>
        ''' Whether the name exists is decided entirely by ProductType_Exists; this method adds no
        ''' trimming or case handling.
        ''' </summary>
        Public Shared Function ProductTypeNameExists(ByVal requestedName As String) As Boolean
            Dim exists As Boolean = False
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            exists = PF.ProductType_Exists(requestedName)
            PF.Dispose()
            PF = Nothing
            Return exists
        End Function

        '************************************************************************
        ' Just saves the ProductType object to the DB, no validation is performed.
        ' relies on  store procedures 
        ' ProductType_Save  - if p.ID = -1 or 0
        '************************************************************************
        Private Shared Function SaveProductType(ByRef pt As ProductType) As Boolean
            ' Insert-only. Only ProductTypeName is sent, and a positive key returned by
            ' ProductType_Save becomes pt.ID. Any other value means failure, and pt is left
            ' unchanged.
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim id As Integer
            id = PF.ProductType_Save(pt.ProductTypeName)
            PF.Dispose()
            PF = Nothing
            If id > 0 Then
                pt.ID = id
                Return True
            Else
                Return False
            End If
        End Function

        '************************************************************************
        ' this function should receive a Loaded ProductType and rewrite it's
        ' values to the DB.  If the ProductType is not valid, it should
        ' return False, else it should return True
        ' relies on  store procedure ProductType_Update
        '************************************************************************
        Public Shared Function UpdateProductType(ByVal pt As ProductType) As Boolean
            ' Updates the type row that pt.ID identifies. The name is the only field written.
            Dim success As Boolean = False
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            success = PF.ProductType_Update( _
            pt.ID, _
            pt.ProductTypeName)
            PF.Dispose()
            PF = Nothing
            Return success
        End Function


        '************************************************************************
        ' deletes the Product Type with the given primary key
        ' relies on  store procedure ProductType_Delete
        '************************************************************************
        Public Shared Function DeleteProductType(ByVal id As Integer) As Boolean
            ' Deletes the type without first checking ProductTypeHasProducts. Any check for
            ' existing products has to be made by the caller.
            Dim success As Boolean = False
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            success = PF.ProductType_Delete(id)
            PF.Dispose()
            PF = Nothing
            Return success
        End Function

        '************************************************************************
        ' copies the product type,
        ' returns the copy of the new id
        ' returns nothing if could not copy
        ' relies on   CatalogServices.ProductTypes.GetProductType() 
        ' and          CatalogServices.ProductTypes.CreateNewProductType()
        '************************************************************************
        <Obsolete()> _
        Private Shared Function CopyProductType(ByVal id As Integer) As ProductType
            ' Loads the type, appends " (2)" to its name and inserts it again through
            ' CreateNewProductType. Because the insert ignores ID, the same object comes back
            ' carrying the key of the new row.
            Dim pt As New ProductType
            pt = GetProductType(id)
            If pt IsNot Nothing Then
                pt.ProductTypeName = pt.ProductTypeName + " (2)"
                Dim newProductType As ProductType
                newProductType = CreateNewProductType(pt)
                Return newProductType
            End If
            pt = Nothing
            Return Nothing
        End Function

        '****************************************************************
        ' returns a string
        '****************************************************************
        Public Shared Function TranslateProductTypeIDToString(ByVal productTypeID As Integer) As String
            ' Returns the stored ProductTypeName for the key, as loaded by GetProductType.
            Dim pt As New ProductType
            pt = CatalogServices.ProductTypes.GetProductType(productTypeID)
            If pt IsNot Nothing Then
                Return pt.ProductTypeName
            End If
            Return "Unknown"
        End Function

        ''' <summary>
        ''' Turns the count from ProductType_ProductCount into a yes or no. For example, 0 gives
        ''' False and 3 gives True.
        ''' </summary>
        Public Shared Function ProductTypeHasProducts(ByVal productTypeID As Integer) As Boolean
            Dim productCount As Integer
            Dim hasProducts As Boolean = False

            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            productCount = PF.ProductType_ProductCount(productTypeID)
            PF.Dispose()
            PF = Nothing
            If productCount > 0 Then
                hasProducts = True
            End If
            Return hasProducts
        End Function


        '************************************************************************
        ' it returns a list of ProductProperty objects sorted according to SortOrder
        ' relies on  store procedure CoreProductType_GetProperties
        '************************************************************************
        Public Shared Function GetCurrentProperties(ByVal productTypeID As Integer) As ProductProperty()
            ' Builds a ProductProperty array in the row order of GetCurrentPropertiesAsDataTable,
            ' which is the type's property order. The field mapping is the same as in
            ' ProductProperties.GetProperty.
            Dim dt As New DataTable
            Dim result() As ProductProperty
            Try
                dt = GetCurrentPropertiesAsDataTable(productTypeID)
                If dt IsNot Nothing Then
                    ' ReDim to Count - 1 makes an array with one slot per row. Zero rows gives
                    ' ReDim result(-1), which is an empty array and not Nothing.
                    ReDim result(dt.Rows.Count - 1)
                    Dim i As Integer
                    Dim dr As DataRow
                    Dim pp As ProductProperty
                    For i = 0 To dt.Rows.Count - 1
                        pp = New ProductProperty
                        dr = dt.Rows(i)

                        pp.ID = CInt(dr.Item("ID"))
                        pp.PropertyName = CStr(dr.Item("PropertyName"))
                        pp.DisplayName = CStr(dr.Item("DisplayName"))
                        ' Same 1 / not-1 flag mapping as in ProductProperties.GetProperty.
                        If Convert.ToInt32(dr.Item("DisplayOnSite")) = 1 Then
                            pp.DisplayOnSite = True
                        Else
                            pp.DisplayOnSite = False
                        End If
                        If Convert.ToInt32(dr.Item("DisplayToDropShipper")) = 1 Then
                            pp.DisplayToDropShipper = True
                        Else
                            pp.DisplayToDropShipper = False
                        End If
                        pp.TypeCode = CType(dr.Item("TypeCode"), ProductPropertyType)
                        pp.DefaultValue = CStr(dr.Item("DefaultValue"))
                        pp.CultureCode = CStr(dr.Item("CultureCode"))
                        dr = Nothing

                        result(i) = pp
                        pp = Nothing
                    Next
                End If
            Catch ex As Exception

            End Try
            ' Any exception is caught and discarded. The caller then receives Nothing if the array
            ' was never sized, or an array whose slots from the failing row onward are Nothing.
            Return result

        End Function

        '************************************************************************
        ' sub implementation of GetCurrentProperties(), some of the methods in this
        ' class depend on the raw datatable also, so I moved it to a separate method
        '************************************************************************
        Public Shared Function GetCurrentPropertiesAsDataTable(ByVal productTypeID As Integer) As DataTable
            ' Returns the raw property rows linked to the type. GetCurrentProperties, AddProperty,
            ' both Move methods and Products.CopyPropertiesToProduct all read the ID and SortOrder
            ' columns of this table.
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim dt As DataTable
            dt = PF.ProductType_GetProperties(productTypeID)
            PF.Dispose()
            PF = Nothing
            Return dt
        End Function

        ''' <summary>
        ''' Returns the table from ProductType_GetAvailableProperties for the type, without further
        ''' processing.
        ''' </summary>
        Public Shared Function GetAvailableProperties(ByVal productTypeID As Integer) As DataTable

            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim dt As DataTable
            dt = PF.ProductType_GetAvailableProperties(productTypeID)

            PF.Dispose()
            PF = Nothing
            Return dt
        End Function


        '************************************************************************
        ' adds a product property to the product type
        ' relies on store proc   CoreProductType_AddProperty
        ' the sort order is set to one past the last current property
        '************************************************************************
        Public Shared Function AddProperty(ByVal productTypeID As Integer, ByVal propertyID As Integer) As Boolean
            ' Appends the property at the end of the type's list. The new SortOrder is the last
            ' row's SortOrder plus one, or 1 when the type has no properties yet. For example, a
            ' last row at 4 gives 5.
            Dim success As Boolean = False
            Dim newSortOrder As Integer = 1
            Dim dt As New DataTable
            dt = GetCurrentPropertiesAsDataTable(productTypeID)

            If dt.Rows.Count > 0 Then
                newSortOrder = CInt(dt.Rows(dt.Rows.Count - 1).Item("SortOrder"))
                newSortOrder += 1
            End If

            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            success = PF.ProductType_AddProperty(productTypeID, propertyID, newSortOrder)
            PF.Dispose()
            PF = Nothing
            Return success
        End Function


        '************************************************************************
        ' removes a product property to the product type
        ' relies on store proc   CoreProductType_RemoveProperty
        '************************************************************************
        Public Shared Function RemoveProperty(ByVal productTypeID As Integer, ByVal propertyID As Integer) As Boolean
            ' Only calls ProductType_RemoveProperty with the type and property pair. The
            ' ProductProperty definition is not deleted here; ProductProperties.DeleteProperty
            ' does that.
            Dim success As Boolean = False

            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            success = PF.ProductType_RemoveProperty(productTypeID, propertyID)
            PF.Dispose()
            PF = Nothing

            Return success
        End Function

        '************************************************************************
        ' moves the specified property up a notch from one sort order to the next
        ' to the option of a list
        ' relies on store proc   CoreProductType_UpdatePropertySortOrder
        '************************************************************************
        Public Shared Function MovePropertyUp(ByVal productTypeID As Integer, ByVal propertyID As Integer) As Boolean
            ' Moves a property one place earlier within its type by swapping SortOrder values with
            ' the property above. For example, with P1(1), P2(2), P3(3), moving P2 up gives P1 2
            ' and P2 1.
            Dim success As Boolean = False

            Dim dt As New DataTable
            dt = GetCurrentPropertiesAsDataTable(productTypeID)
            If dt IsNot Nothing Then
                Dim currentDisplayOrder As Integer = 0
                Dim upperPropertyID As Integer = 0
                Dim upperDisplayOrder As Integer = 0

                Dim foundTarget As Boolean = False
                Dim dr As DataRow
                Dim idx As Integer
                For idx = 0 To dt.Rows.Count - 1
                    dr = dt.Rows(idx)
                    ' Late-bound comparison of the row's ID with the integer argument, as in
                    ' ProductProperties.MoveChoiceUp.
                    If dr.Item("ID") = propertyID Then
                        currentDisplayOrder = CInt(dr.Item("SortOrder"))
                        foundTarget = True
                    Else
                        If foundTarget = False Then
                            upperDisplayOrder = CInt(dr.Item("SortOrder"))
                            upperPropertyID = CInt(dr.Item("ID"))
                        End If
                    End If
                Next

                ' SortOrder 1 is treated as the top of the list. A property already there returns
                ' False without touching the database.
                If (foundTarget = True) And (currentDisplayOrder > 1) Then

                    If dt.Rows.Count > 1 Then
                        ' Both writes are keyed by the type as well as the property, because the
                        ' order is stored per type and property link.
                        success = UpdatePropertySortOrder(productTypeID, upperPropertyID, currentDisplayOrder)
                        success = UpdatePropertySortOrder(productTypeID, propertyID, upperDisplayOrder) And success
                    End If
                End If

            End If
            Return success
        End Function


        '************************************************************************
        ' moves the specified property down a notch from one sort order to the next
        ' to the option of a list
        ' relies on store proc   CoreProductType_UpdatePropertySortOrder
        '************************************************************************
        Public Shared Function MovePropertyDown(ByVal productTypeID As Integer, ByVal propertyID As Integer) As Boolean
            ' Same look-ahead scan as ProductProperties.MoveChoiceDown. The row after the target
            ' supplies lowerPropertyID and lowerDisplayOrder.
            Dim success As Boolean = False
            Dim dt As New DataTable
            dt = GetCurrentPropertiesAsDataTable(productTypeID)
            If dt IsNot Nothing Then
                Dim currentDisplayOrder As Integer = 0
                Dim lowerPropertyID As Integer = 0
                Dim lowerDisplayOrder As Integer = 0
                Dim foundTarget As Boolean = False
                Dim getNext As Boolean = False
                Dim dr As DataRow
                Dim idx As Integer
                For idx = 0 To dt.Rows.Count - 1
                    dr = dt.Rows(idx)
                    If getNext = True Then
                        lowerPropertyID = CInt(dr.Item("ID"))
                        lowerDisplayOrder = CInt(dr.Item("SortOrder"))
                        getNext = False
                        foundTarget = True
                    End If
                    If dr.Item("ID") = propertyID Then
                        currentDisplayOrder = CInt(dr.Item("SortOrder"))
                        getNext = True
                    End If
                Next
                ' Only true when a row follows the target, so the last property cannot move down
                ' and False is returned.
                If (foundTarget = True) Then
                    If dt.Rows.Count > 1 Then
                        success = UpdatePropertySortOrder(productTypeID, propertyID, lowerDisplayOrder)
                        success = UpdatePropertySortOrder(productTypeID, lowerPropertyID, currentDisplayOrder) And success
                    End If
                End If
            End If
            Return success
        End Function

        ''' <summary>
        ''' Writes the SortOrder on the link between one type and one property, which is why both
        ''' IDs are passed.
        ''' </summary>
        Private Shared Function UpdatePropertySortOrder(ByVal productTypeID As Integer, ByVal propertyID As Integer, ByVal sortOrder As Integer) As Boolean
            Dim success As Boolean = False
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            success = PF.ProductType_UpdatePropertySortOrder(productTypeID, propertyID, sortOrder)
            PF.Dispose()
            PF = Nothing
            Return success
        End Function

    End Class '  Product Types



    '************************************************************************
    ' Products
    '
    '
    '************************************************************************
    Public NotInheritable Class Products

        ''' <summary>
        ''' Private constructor so that Products is used only through its Shared members.
        ''' </summary>
        Private Sub New()
        End Sub


        ''' <summary>
        ''' Returns every product row from Product_SelectAll, with no paging.
        ''' </summary>
        Public Shared Function ListAllProducts() As DataTable
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim dt As DataTable
            dt = PF.Product_SelectAll()
            PF.Dispose()
            PF = Nothing
            Return dt
        End Function


        ''' <summary>
        ''' Counts products by loading the full list and reading its row count, so the cost grows
        ''' with the size of the catalog.
        ''' </summary>
        Public Shared Function CurrentProductCount() As Integer
            Dim count As Integer = WebAppSettings.MaxProducts
            Dim dt As DataTable = Products.ListAllProducts
            If dt IsNot Nothing Then
                count = dt.Rows.Count
            End If
            dt.Dispose()
            Return count
        End Function

        '************************************************************************
        ' creates and saves a product of the selected type  ( this
        ' relies on the properties defined in the type
        '*********
        Public Shared Function CreateNewProduct(ByVal newTypeID As Integer, ByVal productID As String) As Product
            ' Creates a product with a key chosen by the caller, for example a SKU-like string,
            ' rather than a generated one. Only ID and ProductTypeID are set; every other field
            ' keeps the defaults of a new Product.
            Dim requestProduct As New Product
            Dim pt As New ProductType
            pt = CatalogServices.ProductTypes.GetProductType(newTypeID)
            If pt IsNot Nothing Then
                requestProduct.ID = productID
                requestProduct.ProductTypeID = newTypeID
            Else
                Return Nothing
            End If
            pt = Nothing
            ' SaveProduct does not write anything back into the object, so the returned instance
            ' is exactly what was built above.
            If CatalogServices.Products.SaveProduct(requestProduct) Then
                Return requestProduct
            End If
            ' if it got this far something went wrong
            Return Nothing
        End Function


        ''' <summary>
        ''' Saves the product row and then its Choices array. The product has to be saved first,
        ''' because linking a choice with AddProductChoiceByID refers to p.ID.
        ''' </summary>
        Public Shared Function CreateNewProduct(ByRef p As Product) As Product

            ' save the item
            If CatalogServices.Products.SaveProduct(p) Then
                ' With no Choices array, only the product row is written.
                If p.Choices IsNot Nothing Then
                    Dim i As Integer
                    Dim x As Integer
                    Dim pc As ProductChoice
                    ' call the prop save on each prop
                    For i = 0 To p.Choices.Length - 1
                        pc = p.Choices(i)
                        ' determine if the choice is new or already exists
                        With pc
                            ' Only choices with an ID below 1 are inserted here. Each item's
                            ' ChoiceID is pointed at the new choice's ID before the item is
                            ' saved. Choices that already have an ID are linked as they are.
                            If (.ID < 1) Then
                                ' ProductChoices.CreateNew writes the new key into the choice. The
                                ' With block reads .ID after this call, so the items below receive
                                ' the real key.
                                If CatalogServices.ProductChoices.CreateNew(p.Choices(i)) Then
                                    'Create the items
                                    If (.Items IsNot Nothing) Then
                                        For x = 0 To .Items.Length - 1
                                            ' Each item is pointed at its parent choice before it
                                            ' is inserted. Inserting it first would store the old
                                            ' ChoiceID.
                                            .Items(x).ChoiceID = .ID
                                            CatalogServices.ProductChoicesItems.CreateNew(.Items(x))
                                        Next
                                    End If

                                End If
                            End If
                            ' A choice whose insert failed still has an ID below 1 and is skipped
                            ' without a link. Linking can also delete the product's inventory
                            ' keys, because AddProductChoiceByID does that for radio-button-list
                            ' and multiple-choice types.
                            If .ID > 0 Then CatalogServices.Products.AddProductChoiceByID(p.ID, .ID)

                        End With
                        pc = Nothing
                    Next
                End If
                ' return the Product
                Return p
            End If
            ' if it got this far something went wrong
            Return Nothing
        End Function



        '************************************************************************
        ' private save product function
        ' relies on  store procedures Product_Save
        '************************************************************************
        Private Shared Function SaveProduct(ByRef p As Product) As Boolean
            ' Inserts the product row. Unlike the other save methods in this file, Product_Save
            ' returns a Boolean and nothing is written back, because the key is the caller-chosen
            ' p.ID. CreationDate, Properties, Choices and InventoryKeys are not passed, so they
            ' are not saved here.
            Dim success As Boolean = False


            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            success = PF.Product_Save( _
            p.ID, _
            p.ProductName, _
            p.ProductTypeID, _
            p.ListPrice, _
            p.SitePrice, _
            p.SiteCost, _
            p.MetaKeywords, _
            p.MetaDescription, _
            p.MetaTitle, _
            p.TaxExempt, _
            p.TaxClass, _
            p.NonShipping, _
            p.ShipSeparately, _
            CType(p.DropShipMode, ProductDropShipMode), _
            p.ShippingWeight, _
            p.ShippingLength, _
            p.ShippingWidth, _
            p.ShippingHeight, _
            CType(p.Status, ProductStatus), _
            p.ImageFileSmall, _
            p.ImageFileMedium, _
            p.MinimumQty, _
            p.ParentID, _
            CType(p.VariantDisplay, VariantDisplayMode), _
            p.InventoryAvailableQty, _
            p.InventoryLowStockNotice, _
            CType(p.InventoryStatus, ProductInventoryStatus), _
            CType(p.InventoryNotAvailableStatus, ProductInventoryStatus), _
            p.InventoryNotAvailableMessage, _
            p.ShortDescription, _
            p.LongDescription, _
            p.ManufacturerID, _
            p.VendorID, _
            p.GiftWrapAllowed, _
            p.ExtraShipFee)
            PF.Dispose()
            PF = Nothing
            Return success
        End Function

        '************************************************************************
        ' the product Heavy find function
        ' returns a single product type object if found else null
        ' relies on  function GetProduct()
        ' relies on  function CatalogServices.ProductTypes.GetCurrentProperties()
        ' relies on  function CatalogServices.ProductChoices.GetChoicesForProduct()
        '************************************************************************
        Public Shared Function GetProductHeavy(ByVal productID As String, ByVal ignoreCache As Boolean) As Product
            ' Builds a fully populated product. The base row comes from GetProduct, which may use
            ' the cache. The type's properties, the product's choices with their items, and its
            ' inventory keys are then attached.
            Dim p As Product
            p = GetProduct(productID, ignoreCache)
            If p IsNot Nothing Then

                ' If GetProduct returned a cached instance, these assignments change the object
                ' that the cache holds, so later cached reads see these collections too.
                p.Properties = CatalogServices.ProductTypes.GetCurrentProperties(p.ProductTypeID)
                p.Choices = CatalogServices.ProductChoices.GetChoicesForProduct(p.ID)
                ' EvaluateInventoryStatus has already run inside GetProduct before InventoryKeys
                ' is set here. Callers that need a status based on the keys, such as
                ' EvaluateInventoryStatusAndUpdate, call it again afterwards.
                p.InventoryKeys = CatalogServices.ProductInventory.GetInventoryForProduct(p.ID)

            End If
            Return p
        End Function

        ''' <summary>
        ''' Returns a product either from the ASP.NET cache or from Product_Load. ignoreCache = True
        ''' skips reading from the cache and also skips storing the result in it.
        ''' </summary>
        Public Shared Function GetProduct(ByVal productID As String, ByVal ignoreCache As Boolean) As Product
            Dim newProduct As New Product
            Dim cacheExists As Boolean = False
            ' check and see if we turned caching off temporarily, needed for strange shop.aspx issue
            If WebAppSettings.DisableProductCaching Then
                cacheExists = False
                ' Not temporarily turned off, get the cached object if it exists
            ElseIf (ignoreCache = False) AndAlso (HttpContext.Current IsNot Nothing) AndAlso (HttpContext.Current.Cache.Item("ProductCache" & productID) IsNot Nothing) Then
                cacheExists = True
            Else
                cacheExists = False
            End If
            If cacheExists = True Then
                ' The cache holds an object reference, so every reader gets the same instance.
                ' Changes a caller makes to it are visible to other readers until the entry is
                ' removed or expires.
                newProduct = CType(HttpContext.Current.Cache.Item("ProductCache" & productID), Product)
            Else
                Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
                Dim dt As DataTable
                ' The database path runs when caching is disabled, the caller asked to bypass the
                ' cache, there is no request, or nothing is cached yet.
                dt = PF.Product_Load(productID)
                PF.Dispose()
                PF = Nothing
                If (dt IsNot Nothing) AndAlso (dt.Rows.Count > 0) Then
                    With dt.Rows(0)
                        ' The ID is taken from the argument rather than from the row.
                        newProduct.ID = productID
                        newProduct.ProductName = CType(.Item("ProductName"), String)
                        newProduct.ProductTypeID = CType(.Item("ProductTypeID"), Integer)
                        ' Price columns may be null. For a null column, the Product's default
                        ' value is kept instead of being set.
                        If Not .IsNull("ListPrice") Then
                            newProduct.ListPrice = CType(.Item("ListPrice"), Decimal)
                        End If
                        If Not .IsNull("SitePrice") Then
                            newProduct.SitePrice = CType(.Item("SitePrice"), Decimal)
                        End If
                        If Not .IsNull("SiteCost") Then
                            newProduct.SiteCost = CType(.Item("SiteCost"), Decimal)
                        End If
                        newProduct.MetaKeywords = CType(.Item("MetaKeywords"), String)
                        newProduct.MetaDescription = CType(.Item("MetaDescription"), String)
                        newProduct.MetaTitle = CType(.Item("MetaTitle"), String)
                        ' Late-bound comparison: a stored 1 means True, and any other value means
                        ' False. The same rule is used for each numeric flag below.
                        If .Item("TaxExempt") = 1 Then
                            newProduct.TaxExempt = True
                        Else
                            newProduct.TaxExempt = False
                        End If
                        newProduct.TaxClass = CType(.Item("TaxClass"), Integer)
                        If .Item("NonShipping") = 1 Then
                            newProduct.NonShipping = True
                        Else
                            newProduct.NonShipping = False
                        End If
                        If .Item("ShipSeparately") = 1 Then
                            newProduct.ShipSeparately = True
                        Else
                            newProduct.ShipSeparately = False
                        End If
                        newProduct.DropShipMode = CType(.Item("DropShipMode"), ProductDropShipMode)
                        newProduct.ShippingWeight = CType(.Item("ShippingWeight"), Double)
                        newProduct.ShippingLength = CType(.Item("ShippingLength"), Double)
                        newProduct.ShippingWidth = CType(.Item("ShippingWidth"), Double)
                        newProduct.ShippingHeight = CType(.Item("ShippingHeight"), Double)
                        newProduct.Status = CType(.Item("Status"), ProductStatus)
                        newProduct.ImageFileSmall = CType(.Item("ImageFileSmall"), String)
                        newProduct.ImageFileMedium = CType(.Item("ImageFileMedium"), String)
                        ' If CreationDate cannot be converted, for example when it is null, the
                        ' time of loading is used instead. Such a product therefore shows a
                        ' different creation date each time it is loaded.
                        Try
                            newProduct.CreationDate = CType(.Item("CreationDate"), DateTime)
                        Catch ex As Exception
                            newProduct.CreationDate = Date.Now
                        End Try
                        newProduct.MinimumQty = CType(.Item("MinimumQty"), Integer)
                        newProduct.ParentID = CType(.Item("ParentID"), Integer)
                        newProduct.VariantDisplay = CType(.Item("VariantDisplayMode"), VariantDisplayMode)
                        newProduct.InventoryAvailableQty = CType(.Item("InventoryAvailableQty"), Integer)
                        newProduct.InventoryLowStockNotice = CType(.Item("InventoryLowStockNotice"), Integer)

                        newProduct.InventoryStatus = CType(.Item("InventoryStatus"), ProductInventoryStatus)
                        newProduct.InventoryNotAvailableStatus = CType(.Item("InventoryNotAvailableStatus"), ProductInventoryStatus)

                        newProduct.InventoryNotAvailableMessage = CType(.Item("InventoryNotAvailableMessage"), String)
                        newProduct.ShortDescription = CType(.Item("ShortDescription"), String)
                        newProduct.LongDescription = CType(.Item("LongDescription"), String)
                        newProduct.ManufacturerID = CType(.Item("ManufacturerID"), Integer)
                        newProduct.VendorID = CType(.Item("VendorID"), Integer)
                        If .Item("GiftWrapAllowed") = 1 Then
                            newProduct.GiftWrapAllowed = True
                        Else
                            newProduct.GiftWrapAllowed = False
                        End If
                        If Not .IsNull("ExtraShipFee") Then
                            newProduct.ExtraShipFee = CType(.Item("ExtraShipFee"), Decimal)
                        End If

                    End With
                End If
                ' newProduct was created with New, so it is never Nothing at this point. When
                ' Product_Load returns no row, a blank Product is still cached and returned.
                ' Only ignoreCache, the DisableProductCaching setting or a call outside a request keeps
                ' it out of the cache.
                If (newProduct IsNot Nothing) And (ignoreCache = False) And (WebAppSettings.DisableProductCaching = False) And (HttpContext.Current IsNot Nothing) Then
                    ' Stores the product with no absolute expiry and a five-minute sliding expiry
                    ' (TimeSpan 0 h, 5 min, 0 s). Each read through the cache renews the five
                    ' minutes, so an entry that is read often stays until it is removed.
                    HttpContext.Current.Cache.Insert("ProductCache" & productID, newProduct, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, New System.TimeSpan(0, 5, 0))
                End If
            End If
            ' Runs on both the cache path and the database path. It changes the product in place,
            ' so a cached instance is re-evaluated each time it is read.
            EvaluateInventoryStatus(newProduct)
            Return newProduct
        End Function

        ''' <summary>
        ''' This overload passes ignoreCache = True. It always reads the database and never adds the
        ''' product to the cache.
        ''' </summary>
        Public Shared Function GetProduct(ByVal productID As String) As Product
            Return GetProduct(productID, True)
        End Function

        Public Shared Function Clone(ByVal id As String, ByVal newID As String) As Product
            ' Loads the source with choices, properties and inventory keys, bypassing the cache,
            ' because the copy helpers read those collections.
            Return CatalogServices.Products.Clone(CatalogServices.Products.GetProductHeavy(id, True), newID)
        End Function


        ''' <summary>
        ''' Copies a product under a new key. A fresh base row is saved with " (2)" appended to the
        ''' name, and then each helper copies one kind of related data. For example, "Widget" with
        ''' ID W1 cloned as W2 becomes "Widget (2)" with W1's properties, choices, categories,
        ''' related items, images, files and volume prices. The Boolean each helper returns is
        ''' ignored, so a failed helper does not stop the clone.
        ''' </summary>
        Public Shared Function Clone(ByVal sourceProduct As Product, ByVal newID As String) As Product
            Dim newProduct As New Product
            ' A separately loaded object is changed, so sourceProduct keeps its own ID and name
            ' while the copy helpers read it.
            newProduct = CatalogServices.Products.GetProduct(sourceProduct.ID)
            If newProduct IsNot Nothing Then
                newProduct.ID = newID
                Dim newName As String = newProduct.ProductName & " (2)"
                newProduct.ProductName = newName
                ' The new row has to exist before the helpers run, because each of them writes
                ' rows keyed by newProduct.ID.
                If CatalogServices.Products.SaveProduct(newProduct) Then
                    ' copy user selected properties
                    ' copy all categories this product is categorized to
                    ' copy product images
                    ' copy related items
                    ' copy volume prices
                    ' copy files (digital delivery),
                    ' copy choices (not shared choices, create new ones inventory needs to be copied also)
                    ' the odd properties copy should have been saved with the save call above

                    CatalogServices.Products.CopyPropertiesToProduct(sourceProduct, newProduct)
                    ' sourceProduct is passed ByRef and its non-shared choices are given new IDs
                    ' inside this helper. After a clone, those entries in sourceProduct.Choices
                    ' therefore hold the keys of the copies.
                    CatalogServices.Products.CopyChoicesToProduct(sourceProduct, newProduct)
                    CatalogServices.Products.CopyCategoriesToProduct(sourceProduct, newProduct)
                    CatalogServices.Products.CopyRelatedItemsToProduct(sourceProduct, newProduct)
                    CatalogServices.Products.CopyExtraImagesToProduct(sourceProduct, newProduct)
                    ' This helper reads HttpContext.Current.Request to find the files folder.
                    ' Outside a web request it fails inside its own Try and returns False, and the
                    ' clone continues.
                    CatalogServices.Products.CopyFilesToProduct(sourceProduct, newProduct)
                    CatalogServices.Products.CopyVolumePricesToProduct(sourceProduct, newProduct)

                    Return newProduct
                End If
                Return Nothing
            End If
            Return Nothing
        End Function


        ''' <summary>
        ''' Writes every editable field of p to the row that p.ID identifies. ProductTypeID and
        ''' CreationDate are not passed, so this method cannot change them.
        ''' </summary>
        Public Shared Function Update(ByRef p As Product) As Boolean
            Dim success As Boolean = False
            If (HttpContext.Current IsNot Nothing) AndAlso (HttpContext.Current.Cache.Item("ProductCache" & p.ID) IsNot Nothing) Then
                'messes up copy from cache if not removed and then reinserted
                HttpContext.Current.Cache.Remove("ProductCache" & p.ID)
            End If
            ' The cache entry is already gone at this point, so the next GetProduct that uses the
            ' cache reloads the row just written.
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            success = PF.Product_Update( _
            p.ID, _
            p.ProductName, _
            p.ListPrice, _
            p.SitePrice, _
            p.SiteCost, _
            p.MetaKeywords, _
            p.MetaDescription, _
            p.MetaTitle, _
            p.TaxExempt, _
            p.TaxClass, _
            p.NonShipping, _
            p.ShipSeparately, _
            CType(p.DropShipMode, ProductDropShipMode), _
            p.ShippingWeight, _
            p.ShippingLength, _
            p.ShippingWidth, _
            p.ShippingHeight, _
            CType(p.Status, ProductStatus), _
            p.ImageFileSmall, _
            p.ImageFileMedium, _
            p.MinimumQty, _
            p.ParentID, _
            CType(p.VariantDisplay, VariantDisplayMode), _
            p.InventoryAvailableQty, _
            p.InventoryLowStockNotice, _
            CType(p.InventoryStatus, ProductInventoryStatus), _
            CType(p.InventoryNotAvailableStatus, ProductInventoryStatus), _
            p.InventoryNotAvailableMessage, _
            p.ShortDescription, _
            p.LongDescription, _
            p.ManufacturerID, _
            p.VendorID, _
            p.GiftWrapAllowed, _
            p.ExtraShipFee)
            PF.Dispose()

            PF = Nothing
            Return success
        End Function

        '************************************************************************
        ' deletes the product with the given primary key
        ' relies on  store procedure Product_Delete
        '************************************************************************
        Public Shared Function Delete(ByVal productID As String) As Boolean
            ' Removes the cached copy first, for the same reason as in Update, and then deletes
            ' the row through Product_Delete.
            Dim success As Boolean = False
            If (HttpContext.Current IsNot Nothing) AndAlso (HttpContext.Current.Cache.Item("ProductCache" & productID) IsNot Nothing) Then
                'messes up copy from cache if not removed and then reinserted
                HttpContext.Current.Cache.Remove("ProductCache" & productID)
            End If
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            success = PF.Product_Delete(productID)
            PF.Dispose()
            PF = Nothing
            Return success
        End Function

        '************************************************************************
        ' returns the categories attached to  a product
        '************************************************************************
        Public Shared Function GetCategories(ByVal productID As String) As DataTable
            ' Returns the categories linked to the product. CopyCategoriesToProduct reads the id
            ' column of this table.
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim ds As New DataTable
            ds = PF.Product_GetCategories(productID)
            PF.Dispose()
            PF = Nothing
            Return ds
        End Function

        '************************************************************************
        ' returns the categories which are not attached to  a product
        '************************************************************************
        Public Shared Function GetNOTCategories(ByVal productID As String) As DataTable
            ' Returns the table from Product_GetNOTCategories, without further processing.
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim ds As New DataTable
            ds = PF.Product_GetNOTCategories(productID)
            PF.Dispose()
            PF = Nothing
            Return ds
        End Function

        '************************************************************************
        ' adds one category to an existing product
        '************************************************************************
        Public Shared Function AddCategoryToProduct(ByVal productID As String, ByVal categoryID As String) As Boolean

            ' The string category key is converted to Integer with CType, so text that is not
            ' numeric raises an exception. Categories.AddProductToCategory then converts it back
            ' to a string for the data layer.
            Return CatalogServices.Categories.AddProductToCategory(CType(categoryID, Integer), productID)
        End Function

        '************************************************************************
        ' removes one category from an existing product
        '************************************************************************
        Public Shared Function RemoveCategoryFromProduct(ByVal productID As String, ByVal categoryID As String) As Object

            ' Declared As Object, but the value is the Boolean from
            ' Categories.RemoveProductFromCategory.
            Return CatalogServices.Categories.RemoveProductFromCategory(CType(categoryID, Integer), productID)
        End Function


        '************************************************************************
        ' returns DataTable of Product search results
        '************************************************************************
        Public Shared Function FindProductsByKeyword(ByVal keyword As String, ByVal maxResults As Integer, ByVal sortOrder As CategorySortOrder, ByVal showInactive As Boolean) As DataTable
            Dim dt As DataTable
            ' Searching is delegated to SearchEngine.SearchServices.KeywordSearch. The sort enum
            ' is passed as its integer value, and the connection string is handed over explicitly.
            dt = SearchEngine.SearchServices.KeywordSearch(keyword, WebAppSettings.ConnectionString, maxResults, CInt(sortOrder), showInactive)
            Return dt
        End Function

        '************************************************************************
        ' returns DataTable of Product search results
        ' relies on store proc  Product_SelectByType
        '************************************************************************
        Public Shared Function FindProductsByType(ByVal productTypeID As Integer, ByVal sortOrder As CategorySortOrder) As DataTable
            ' Returns products of one type through Product_SelectByType, with the sort enum passed
            ' as an integer.
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim dt As DataTable

            dt = PF.Product_SelectByType(productTypeID, CInt(sortOrder))

            PF.Dispose()
            PF = Nothing

            Return dt
        End Function

        '************************************************************************
        ' returns DataTable of Product search results
        ' relies on store proc  Products_SelectByType_ADMIN
        '************************************************************************
        Public Shared Function FindProductsByType_ADMIN(ByVal productTypeID As Integer) As DataTable
            ' Admin listing of products by type; the sort order is set by the data layer.
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim dt As DataTable

            dt = PF.Product_SelectByType_ADMIN(productTypeID)

            PF.Dispose()
            PF = Nothing

            Return dt
        End Function

        ''' <summary>
        ''' Admin listing of a manufacturer's products, returned as they come from the data layer.
        ''' </summary>
        Public Shared Function FindByManufacturer_Admin(ByVal manufacturerID As Integer) As DataTable
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim dt As DataTable

            dt = PF.Product_SelectByManufacturerAdmin(manufacturerID)

            PF.Dispose()
            PF = Nothing

            Return dt
        End Function


        ''' <summary>
        ''' Admin listing of a vendor's products, returned as they come from the data layer.
        ''' </summary>
        Public Shared Function FindByVendor_Admin(ByVal vendorID As Integer) As DataTable
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim dt As DataTable

            dt = PF.Product_SelectByVendorAdmin(vendorID)

            PF.Dispose()
            PF = Nothing

            Return dt
        End Function

        '************************************************************************
        ' adds one related item to an existing product
        ' 
        '************************************************************************
        Public Shared Function AddRelatedItemToProduct(ByVal productID As String, ByVal relatedProductID As String) As Boolean
            ' Adds a one-way link from productID to relatedProductID. No reverse link is created
            ' by this call.
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim success As Boolean = False

            success = PF.Product_AddRelatedItem(productID, relatedProductID)
            PF.Dispose()
            PF = Nothing

            Return success
        End Function

        '************************************************************************
        ' removes one related item from an existing product
        '************************************************************************
        Public Shared Function RemoveRelatedItemFromProduct(ByVal productID As String, ByVal relatedProductID As String) As Boolean
            ' Removes only the productID to relatedProductID link, in that direction.
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim success As Boolean = False

            success = PF.Product_DeleteRelatedItem(productID, relatedProductID)

            PF.Dispose()
            PF = Nothing

            Return success
        End Function

        '************************************************************************
        ' returns the related items attached to  a product
        '************************************************************************
        Public Shared Function GetRelatedItems(ByVal productID As String) As DataTable
            ' Defaults to the inventory-aware query, Product_GetRelatedItems.
            Return GetRelatedItems(productID, False)
        End Function


        ''' <summary>
        ''' The flag chooses between Product_GetRelatedItems and
        ''' Product_GetRelatedItems_IgnoreInventory; no other processing is done.
        ''' </summary>
        Public Shared Function GetRelatedItems(ByVal productID As String, ByVal ignoreInventory As Boolean) As DataTable
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim ds As New DataTable
            If Not ignoreInventory Then
                ds = PF.Product_GetRelatedItems(productID)
            Else
                ds = PF.Product_GetRelatedItems_IgnoreInventory(productID)
            End If
            PF.Dispose()
            PF = Nothing
            Return ds
        End Function

        '************************************************************************
        ' returns the items which are not attached to  a product
        '************************************************************************
        Public Shared Function GetNOTRelatedItems(ByVal productID As String) As DataTable
            ' Returns the table from Product_GetNOTRelatedItems, without further processing.
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim ds As New DataTable
            ds = PF.Product_GetNOTRelatedItems(productID)
            PF.Dispose()
            PF = Nothing
            Return ds
        End Function

        '************************************************************************
        ' returns the value of the selected property
        ' relies on store proc   Product_GetProperty
        '*************************************************************************
        Public Shared Function GetPropertyValue(ByVal productID As String, ByVal propertyID As Integer) As String
            ' Resolves a property value in three steps: the stored value for the product,
            ' otherwise the property's DefaultValue, otherwise a fallback for its type. For
            ' example, a currency property with no stored value and a blank default returns "0".
            Dim returnValue As String = ""
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim dt As DataTable = PF.Product_GetPropertyValue(productID, propertyID)
            PF.Dispose()
            PF = Nothing
            ' A row here means the product has its own stored value, which is returned even if it
            ' is an empty string.
            If dt.Rows.Count > 0 Then
                ' if the property is set return it
                returnValue = CType(dt.Rows(0).Item("PropertyValue"), String)
            Else
                ' if the property is not set for the product
                ' return the default property value
                ' it's dodgy code, if the datatype is currency and no value is set
                ' return 0.00, if 0.00 is the default set in the type and datatype=currency
                ' no problem
                Dim prop As ProductProperty = CatalogServices.ProductProperties.GetProperty(propertyID)
                If prop IsNot Nothing Then
                    returnValue = prop.DefaultValue
                End If
                ' Trimming means a default made only of spaces counts as empty and is replaced by
                ' the fallback for the type.
                If returnValue.Trim.Length < 1 Then
                    ' if the value is empty make it a safe value
                    Select Case prop.TypeCode
                        Case ProductPropertyType.CurrencyField
                            returnValue = "0"
                        Case ProductPropertyType.DateField
                            ' Date fields fall back to the current time formatted with the current
                            ' culture, so the text depends on the server's culture settings.
                            returnValue = Date.Now.ToString
                        Case ProductPropertyType.HyperLink
                            returnValue = ""
                        Case ProductPropertyType.MultipleChoiceField
                            returnValue = "0"
                        Case ProductPropertyType.TextField
                            returnValue = ""
                        ' Other type codes leave returnValue as the trimmed-empty default.
                        Case Else

                    End Select

                End If

            End If

            ' The result is always a string and never Nothing, as long as one of the branches
            ' above assigned it.
            Return returnValue
        End Function

        '************************************************************************
        ' returns the all properties values set for the product
        ' relies on store proc   Product_GetAllPropertyValues
        '*************************************************************************
        Public Shared Function GetAllPropertyValues(ByVal productID As String) As DataTable
            ' Returns every stored property value of the product in one table.
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim dt As DataTable
            dt = PF.Product_GetAllPropertyValues(productID)
            PF.Dispose()
            PF = Nothing
            Return dt
        End Function

        '************************************************************************
        ' sets the property value for selected product
        ' relies on store proc   Product_SetPropertyValue
        '*************************************************************************
        Public Shared Function SetPropertyValue(ByVal productID As String, ByVal propertyID As Integer, ByVal propertyValue As String) As Boolean
            ' Writes one property value as a string. Its format is not checked here.
            Dim success As Boolean
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            success = PF.Product_SetPropertyValue(productID, propertyID, propertyValue)
            PF.Dispose()
            PF = Nothing
            Return success
        End Function

        ''' <summary>
        ''' Copies the property values of the source type's properties to the destination product.
        ''' Values are read through GetPropertyValue, so a property the source never set is written
        ''' to the destination as its resolved default, for example "0" for a currency property.
        ''' </summary>
        Public Shared Function CopyPropertiesToProduct(ByVal sourceProduct As Product, ByVal destinationProduct As Product) As Boolean
            Dim success As Boolean = False
            Try
                Dim dt As DataTable
                ' select only the properties for the source objects product type
                dt = CatalogServices.ProductTypes.GetCurrentPropertiesAsDataTable(sourceProduct.ProductTypeID)
                Dim idx As Integer
                ' The loop covers the properties linked to the source's type. A property value
                ' stored for the source outside that set is not copied.
                For idx = 0 To dt.Rows.Count - 1
                    ' for as many properties that are returned (they are selected per type)
                    ' get the properties for the source object
                    ' and then set the property type id for the new object
                    SetPropertyValue(destinationProduct.ID, CInt(dt.Rows(idx).Item("id")), GetPropertyValue(sourceProduct.ID, CInt(dt.Rows(idx).Item("id"))))
                Next
                dt = Nothing
                success = True
            Catch ex As Exception
                ' An exception stops the loop and returns False. Values already written for
                ' earlier properties are kept.
                success = False
            End Try
            Return success
        End Function


        ''' <summary>
        ''' Links the destination product to each category the source belongs to, one
        ''' AddCategoryToProduct call per row of GetCategories.
        ''' </summary>
        Public Shared Function CopyCategoriesToProduct(ByVal sourceProduct As Product, ByVal destinationProduct As Product) As Boolean
            Dim success As Boolean = False
            Try
                Dim dt As DataTable
                dt = CatalogServices.Products.GetCategories(sourceProduct.ID)
                If dt IsNot Nothing Then
                    Dim idx As Integer
                    For idx = 0 To dt.Rows.Count - 1
                        CatalogServices.Products.AddCategoryToProduct(destinationProduct.ID, CStr(dt.Rows(idx).Item("id")))
                    Next
                End If
                dt = Nothing
                success = True
            Catch ex As Exception
                ' A failure part-way through keeps the links already added and returns False.
                success = False
            End Try
            Return success
        End Function

        ''' <summary>
        ''' Reads the source's related items through the inventory-aware query, so only the rows
        ''' that Product_GetRelatedItems returns are linked to the destination.
        ''' </summary>
        Public Shared Function CopyRelatedItemsToProduct(ByVal sourceProduct As Product, ByVal destinationProduct As Product) As Boolean
            Dim success As Boolean = False
            Try
                Dim dt As DataTable
                dt = CatalogServices.Products.GetRelatedItems(sourceProduct.ID)
                If dt IsNot Nothing Then
                    Dim idx As Integer
                    For idx = 0 To dt.Rows.Count - 1
                        CatalogServices.Products.AddRelatedItemToProduct(destinationProduct.ID, CStr(dt.Rows(idx).Item("id")))
                    Next
                End If
                dt = Nothing
                success = True
            Catch ex As Exception
                success = False
            End Try
            Return success
        End Function

        ''' <summary>
        ''' Creates new ProductImage records for the destination that point to the same FileName and
        ''' Caption as the source's images. No image file is copied, so both products share each
        ''' file.
        ''' </summary>
        Public Shared Function CopyExtraImagesToProduct(ByVal sourceProduct As Product, ByVal destinationProduct As Product) As Boolean
            Dim success As Boolean = False
            Try
                Dim dt As DataTable
                dt = GetAdditionalImagesForProduct(sourceProduct.ID)
                If dt IsNot Nothing Then
                    Dim idx As Integer
                    For idx = 0 To dt.Rows.Count - 1
                        Dim newImage As New ProductImage
                        newImage.Caption = CStr(dt.Rows(idx).Item("Caption"))
                        newImage.FileName = CStr(dt.Rows(idx).Item("FileName"))
                        newImage.ProductID = destinationProduct.ID
                        CatalogServices.ProductImages.CreateNewProductImage(newImage)
                        newImage = Nothing
                    Next
                End If
                dt = Nothing
                success = True
            Catch ex As Exception
                success = False
            End Try
            Return success
        End Function
        ''' <summary>
        ''' Copies each downloadable file of the source. Every file is stored on disk under the
        ''' application's files folder as productID_FileName.config, so the copy is a file copy
        ''' followed by a new database record. For example, W1_manual.pdf.config becomes
        ''' W2_manual.pdf.config when cloning W1 to W2.
        ''' </summary>
        Public Shared Function CopyFilesToProduct(ByVal sourceProduct As Product, ByVal destinationProduct As Product) As Boolean
            Dim success As Boolean = False

            Try

                Dim myfiledownloads As DataTable
                ' Needs an active web request to find the physical application path. Without one,
                ' the exception is caught and the method returns False.
                Dim filePath As String = HttpContext.Current.Request.PhysicalApplicationPath
                ' Path.Combine with "files\" leaves a trailing separator, so plain concatenation
                ' below gives a valid path.
                filePath = System.IO.Path.Combine(filePath, "files\")
                myfiledownloads = Files.GetDownloadsForProduct(sourceProduct.ID)
                If myfiledownloads IsNot Nothing Then
                    Dim i As Integer
                    Dim sourceFile As String
                    Dim destinationFile As String
                    For i = 0 To myfiledownloads.Rows.Count - 1
                        With myfiledownloads.Rows(i)
                            sourceFile = filePath & sourceProduct.ID & "_" & .Item("FileName") & ".config"
                            destinationFile = filePath & destinationProduct.ID & "_" & .Item("FileName") & ".config"
                            ' File.Copy does not overwrite. If the destination name already
                            ' exists, an exception ends the loop, and files copied earlier stay in
                            ' place.
                            System.IO.File.Copy(sourceFile, destinationFile)
                            ' create fileID in database
                            Files.AddNewFileDownload(destinationProduct.ID, CInt(.Item("AvailableMinutes")), CInt(.Item("MaxDownloads")), CStr(.Item("FileName")), CStr(.Item("Title")))
                            sourceFile = Nothing
                            destinationFile = Nothing
                        End With
                    Next
                End If
                success = True
            Catch ex As Exception
                success = False
            End Try
            Return success
        End Function

        ''' <summary>
        ''' Copies the source's choices onto the destination. A shared choice only gets a link. A
        ''' non-shared choice is inserted as a new choice with all its items and then linked.
        ''' </summary>
        Public Shared Function CopyChoicesToProduct(ByRef sourceProduct As Product, ByRef destinationProduct As Product) As Boolean
            Dim success As Boolean = False
            Try

                Dim i As Integer
                Dim tmpChoice As ProductChoice
                For i = 0 To sourceProduct.Choices.Length - 1
                    With sourceProduct.Choices(i)
                        If .IsShared = True Then
                            ' if shared, all that happens is a reference is added to the destination product
                            CatalogServices.Products.AddProductChoiceByID(destinationProduct.ID, .ID)
                        Else
                            ' if not shared, then a new instance of the choice needs to be added to the 
                            ' destination object. this means that we need to create a new choice
                            ' and all the items for that choice
                            tmpChoice = sourceProduct.Choices(i)
                            ' CreateNew inserts without sending an ID and writes the new key back,
                            ' so this reset only changes the in-memory object until that happens.
                            tmpChoice.ID = 0
                            If CatalogServices.ProductChoices.CreateNew(tmpChoice) Then
                                If tmpChoice.ID > 0 Then
                                    ' The link is added before the items are inserted. Each item
                                    ' still gets the new ChoiceID below before it is saved.
                                    CatalogServices.Products.AddProductChoiceByID(destinationProduct.ID, tmpChoice.ID)
                                    Dim x As Integer
                                    ' An exception here, for example when a non-shared choice has
                                    ' no Items array, ends the whole copy with False, and the
                                    ' choices already copied remain.
                                    For x = 0 To tmpChoice.Items.Length - 1
                                        tmpChoice.Items(x).ChoiceID = tmpChoice.ID
                                        CatalogServices.ProductChoicesItems.CreateNew(tmpChoice.Items(x))
                                    Next
                                End If
                            End If
                            tmpChoice = Nothing
                        End If
                    End With
                Next
                success = True
            Catch ex As Exception
                success = False
            End Try
            Return success
        End Function
        ''' <summary>
        ''' Copies every volume price row (Qty and Price from the first table) to the destination as
        ''' a new discount record.
        ''' </summary>
        Public Shared Function CopyVolumePricesToProduct(ByVal sourceProduct As Product, ByVal destinationProduct As Product) As Boolean
            Dim success As Boolean = False
            Try

                Dim prices As DataSet
                prices = CatalogServices.ProductVolumeDiscounts.GetForProduct(sourceProduct.ID)
                ' A result with no tables is treated as having no prices, and the method reports
                ' success.
                If (prices IsNot Nothing) And (prices.Tables.Count > 0) Then
                    Dim i As Integer
                    With prices.Tables(0)
                        For i = 0 To .Rows.Count - 1
                            CatalogServices.ProductVolumeDiscounts.CreateNew(destinationProduct.ID, CInt(.Rows(i).Item("Qty")), CDec(.Rows(i).Item("Price")))
                        Next
                    End With
                End If
                success = True
            Catch ex As Exception
                success = False
            End Try
            Return success
        End Function

        ''' <summary>
        ''' Returns the product's extra image rows. CopyExtraImagesToProduct reads their Caption and
        ''' FileName columns.
        ''' </summary>
        Public Shared Function GetAdditionalImagesForProduct(ByVal productID As String) As DataTable
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim dt As DataTable
            dt = PF.ProductImage_GetImagesByProduct(productID)
            PF.Dispose()
            PF = Nothing
            Return dt
        End Function

        '************************************************************************
        ' the rule for box dimensions is that the longest dimension should be the Length
        ' the next longest the Width
        '
        '************************************************************************
        Public Shared Sub SortShippingSizes(ByRef p As Product)
            ' Three compare-and-swap steps order the dimensions so that Length is at least Width
            ' and Width is at least Height. For example, L2 W5 H9 becomes L5 W2 H9, then L9 W2 H5,
            ' then L9 W5 H2.
            Dim tmp As Double

            If p.ShippingWidth > p.ShippingLength Then
                tmp = p.ShippingLength
                p.ShippingLength = p.ShippingWidth
                p.ShippingWidth = tmp
            End If

            If p.ShippingHeight > p.ShippingLength Then
                tmp = p.ShippingLength
                p.ShippingLength = p.ShippingHeight
                p.ShippingHeight = tmp
            End If

            If p.ShippingHeight > p.ShippingWidth Then
                tmp = p.ShippingWidth
                p.ShippingWidth = p.ShippingHeight
                p.ShippingHeight = tmp
            End If
        End Sub


        ' this should be called after inventory keys are sorted out
        ' it properly translate inventory into workable objects
        '************************************************************************
        ' updates the product status to accomodate inventory quantities
        ' and other settings
        '
        '************************************************************************
        Public Shared Sub EvaluateInventoryStatus(ByRef p As Product)
            ' When inventory is disabled site-wide, only the available quantity is set, to
            ' WebAppSettings.OrderLimitQuantity. InventoryStatus is left unchanged.
            If WebAppSettings.DisableInventory = True Then
                p.InventoryAvailableQty = WebAppSettings.OrderLimitQuantity
            Else


                ' if inventory tracking is turned off for this product
                ' and the product is always available don't change the status
                '
                If p.InventoryNotAvailableStatus = ProductInventoryStatus.Available Then
                    ' this product should remain valid regardless of inventory set the qty
                    ' available to a high number so it can be added to cart
                    p.InventoryStatus = ProductInventoryStatus.Available
                    ' A product whose out-of-stock status is itself Available is always orderable.
                    ' Its quantity is set to the order limit so that quantity checks pass.
                    p.InventoryAvailableQty = WebAppSettings.OrderLimitQuantity
                Else
                    ' if the item has no inventory keys then use the
                    ' base inventory to track the product
                    If p.InventoryKeys Is Nothing Then
                        ' Uses the product's own quantity. Stock at or below the low-stock
                        ' threshold takes InventoryNotAvailableStatus. For example, a quantity of
                        ' 3 with a threshold of 5 is not available, while 6 is available.
                        If p.InventoryAvailableQty <= p.InventoryLowStockNotice Then
                            p.InventoryStatus = p.InventoryNotAvailableStatus
                        Else
                            p.InventoryStatus = ProductInventoryStatus.Available
                        End If
                    Else
                        ' if the item has inventory keys then run them to determine
                        ' the status of the item
                        If p.InventoryKeys.Length > 0 Then
                            Dim isAvailable As Boolean = False
                            ' With inventory keys, the product's quantity becomes the sum of the
                            ' keys' quantities, replacing the stored value.
                            p.InventoryAvailableQty = 0
                            Dim i As Integer
                            For i = 0 To p.InventoryKeys.Length - 1
                                p.InventoryAvailableQty += p.InventoryKeys(i).Qty
                                ' Availability depends on at least one key being above the
                                ' threshold, not on the total. With a threshold of 5, keys of 2
                                ' and 7 total 9 and count as Available. Keys of 3 and 4 total 7
                                ' but take the not-available status.
                                If p.InventoryKeys(i).Qty > p.InventoryLowStockNotice Then
                                    isAvailable = True
                                End If
                            Next
                            If isAvailable = True Then
                                p.InventoryStatus = ProductInventoryStatus.Available
                            Else
                                p.InventoryStatus = p.InventoryNotAvailableStatus
                            End If
                        Else
                            'no inventory keys, evaluate main qty and notice
                            If p.InventoryAvailableQty <= p.InventoryLowStockNotice Then
                                p.InventoryStatus = p.InventoryNotAvailableStatus
                            Else
                                p.InventoryStatus = ProductInventoryStatus.Available
                            End If
                        End If
                    End If
                End If
            End If

        End Sub

        ''' <summary>
        ''' Recomputes and saves a product's stock state. The heavy load bypasses the cache so that
        ''' inventory keys are present. EvaluateInventoryStatus then sets status and quantity, and
        ''' Update writes them back and removes the cached copy. The Boolean from Update is not
        ''' returned.
        ''' </summary>
        Public Shared Sub EvaluateInventoryStatusAndUpdate(ByVal productID As String)
            Dim p As Product
            p = GetProductHeavy(productID, True)
            CatalogServices.Products.EvaluateInventoryStatus(p)
            CatalogServices.Products.Update(p)
            p = Nothing
        End Sub
        ' ----------------------------------MANAGE PRODUCT CHOICES----------------------------------------

        ' adds a product choice to a product
        ' if the parameter choice doesn't exist, it creates it
        Public Shared Function AddProductChoice(ByVal productID As String, ByRef pc As ProductChoice) As Boolean
            ' Links a choice to a product and inserts it first if its ID is below 1. CreateNew
            ' writes the new key into pc, and the link below reads it.
            Dim success As Boolean = False
            Try
                If pc.ID < 1 Then
                    ProductChoices.CreateNew(pc)
                End If
                success = CatalogServices.Products.AddProductChoiceByID(productID, pc.ID)
            Catch ex As Exception
                ' Exceptions are written to the trace and reported as False.
                Trace.Write(ex.Message)
            End Try
            Return success
        End Function

        'Given a product choice ID, either from the master choice list or a shared choice
        ' attach the choice to the product
        Public Shared Function AddProductChoiceByID(ByVal productID As String, ByVal productChoiceID As Integer) As Boolean
            ' Adds the link, then reloads the choice to check its type. For a radio button list or
            ' multiple-choice field, all inventory keys of the product are deleted.
            Dim success As Boolean = False
            Dim DF As New DataFunctions(WebAppSettings.ConnectionString)
            Try
                success = DF.ProductXProductChoice_Add(productID, productChoiceID)
                Dim pc As ProductChoice
                pc = ProductChoices.GetProductChoice(productChoiceID)
                ' if the choice is new or else this will return nothing
                ' if the choice is added and is either a radio button list
                ' or a combo selection, then it inventory is controlled along choice lines
                ' and its base inventory record needs to be cleaned up
                If pc IsNot Nothing Then
                    If pc.TypeCode = ProductChoiceType.RadioButtonList _
                       Or pc.TypeCode = ProductChoiceType.MultipleChoiceField Then
                        ' This deletion runs whenever the reloaded choice has one of those types,
                        ' whether or not the link insert reported success.
                        CatalogServices.ProductInventory.DeleteForProduct(productID)
                    End If
                End If
            Catch ex As Exception
                Trace.Write(ex.Message)
            End Try

            ' Dispose is placed after the Try/Catch, so it runs whether or not the calls above
            ' threw.
            DF.Dispose()
            DF = Nothing
            Return success
        End Function


        ''' <summary>
        ''' Removes only the link between the product and the choice. The choice row itself stays in
        ''' place; ProductChoices.Delete removes it.
        ''' </summary>
        Public Shared Function RemoveProductChoice(ByVal productID As String, ByVal productChoiceID As Integer) As Boolean
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim success As Boolean = False

            success = PF.ProductXProductChoice_Delete(productID, productChoiceID)
            PF.Dispose()
            PF = Nothing

            Return success
        End Function


        '************************************************************************
        ' moves the specified product choice up a notch from one sort order to the next
        ' to the option of a list
        '************************************************************************
        Public Shared Function MoveProductChoiceUp(ByVal productID As String, ByVal productChoiceID As Integer) As Boolean
            ' Moves a choice one place earlier within this product by swapping link SortOrder
            ' values with the choice above. For example, choices at 1, 2, 3: moving the one at 3
            ' up leaves the former second choice at 3 and it at 2.
            Dim success As Boolean = False
            Dim dt As New DataTable
            dt = CatalogServices.ProductChoices.GetChoicesForProductAsDataTable(productID)
            If dt IsNot Nothing Then
                Dim currentSortOrder As Integer = 0
                Dim upperChoiceID As Integer = 0
                Dim upperSortOrder As Integer = 0
                Dim foundTarget As Boolean = False
                Dim dr As DataRow
                Dim idx As Integer
                For idx = 0 To dt.Rows.Count - 1
                    dr = dt.Rows(idx)
                    If dr.Item("ID") = productChoiceID Then
                        currentSortOrder = CInt(dr.Item("SortOrder"))
                        foundTarget = True
                    Else
                        If foundTarget = False Then
                            upperSortOrder = CInt(dr.Item("SortOrder"))
                            upperChoiceID = CInt(dr.Item("ID"))
                        End If
                    End If
                Next
                ' SortOrder 1 is the top of the list. A choice already there, or one that is not
                ' linked to the product, returns False with no writes.
                If (foundTarget = True) And (currentSortOrder > 1) Then
                    If dt.Rows.Count > 1 Then
                        success = UpdateProductChoiceSortOrder(productID, upperChoiceID, currentSortOrder)
                        success = UpdateProductChoiceSortOrder(productID, productChoiceID, upperSortOrder) And success
                    End If
                End If
            End If
            Return success
        End Function

        '************************************************************************
        ' moves the specified product choice down a notch from one sort order to the next
        ' to the option of a list
        '************************************************************************
        Public Shared Function MoveProductChoiceDown(ByVal productID As String, ByVal productChoiceID As Integer) As Boolean
            ' Look-ahead scan as in the other MoveDown methods. The row after the target supplies
            ' lowerChoiceID and lowerSortOrder, and foundTarget is only set when such a row
            ' exists.
            Dim success As Boolean = False
            Dim dt As New DataTable
            dt = CatalogServices.ProductChoices.GetChoicesForProductAsDataTable(productID)
            If dt IsNot Nothing Then
                Dim currentSortOrder As Integer = 0
                Dim lowerChoiceID As Integer = 0
                Dim lowerSortOrder As Integer = 0
                Dim foundTarget As Boolean = False
                Dim getNext As Boolean = False

                Dim dr As DataRow
                Dim idx As Integer
                For idx = 0 To dt.Rows.Count - 1
                    dr = dt.Rows(idx)
                    If getNext = True Then
                        lowerChoiceID = CInt(dr.Item("ID"))
                        lowerSortOrder = CInt(dr.Item("SortOrder"))
                        getNext = False
                        foundTarget = True
                    End If
                    If dr.Item("ID") = productChoiceID Then
                        currentSortOrder = CInt(dr.Item("SortOrder"))
                        getNext = True
                    End If
                Next
                If (foundTarget = True) Then
                    If dt.Rows.Count > 1 Then
                        success = UpdateProductChoiceSortOrder(productID, productChoiceID, lowerSortOrder)
                        success = UpdateProductChoiceSortOrder(productID, lowerChoiceID, currentSortOrder) And success
                    End If
                End If
            End If
            Return success
        End Function

        ''' <summary>
        ''' The order is stored on the link between the product and the choice and is keyed by both
        ''' IDs, so the same choice can have its own position in each product.
        ''' </summary>
        Private Shared Function UpdateProductChoiceSortOrder(ByVal productID As String, ByVal productChoiceID As Integer, ByVal sortOrder As Integer) As Boolean
            Dim success As Boolean = False
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Try
                success = PF.ProductXProductChoice_Update(productID, productChoiceID, sortOrder)
            Catch ex As Exception
                Trace.Write(ex.Message)
            End Try

            PF.Dispose()
            PF = Nothing
            Return success
        End Function

    End Class ' Products

    '************************************************************************
    ' class to hold the ProductChoice Functions
    '************************************************************************
    Public NotInheritable Class ProductChoices

        ''' <summary>
        ''' Private constructor so that ProductChoices is used only through its Shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        '************************************************************************
        ' Used to load a full choice, this object should never be cached as it
        ' represent a read intensive structure. Better to call this once in most
        ' cases
        '************************************************************************
        Public Shared Function GetProductChoice(ByVal id As Integer) As ProductChoice
            ' Returns a choice with its items loaded, or Nothing when ProductChoice_Load returns
            ' no table or no row. This differs from the GetProduct and GetCategory loaders, which
            ' return blank objects.
            Dim BF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim dt As DataTable = BF.ProductChoice_Load(id)
            BF.Dispose()
            BF = Nothing
            Dim pc As ProductChoice
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    pc = New ProductChoice
                    ' The key comes from the argument. Each column below is checked for null, so a
                    ' null column leaves the default value of a new ProductChoice.
                    pc.ID = id
                    With dt.Rows(0)
                        If Not .IsNull("DisplayName") Then
                            pc.DisplayName = CType(.Item("DisplayName"), String)
                        End If
                        If Not .IsNull("Shared") Then
                            If .Item("Shared") = 1 Then
                                pc.IsShared = True
                            Else
                                pc.IsShared = False
                            End If
                        End If
                        If Not .IsNull("PropertyName") Then
                            pc.PropertyName = CType(.Item("PropertyName"), String)
                        End If
                        If Not .IsNull("TextColumns") Then
                            pc.TextColumns = CType(.Item("TextColumns"), Integer)
                        End If
                        If Not .IsNull("TextRows") Then
                            pc.TextRows = CType(.Item("TextRows"), Integer)
                        End If
                        If Not .IsNull("TextWrap") Then
                            If .Item("TextWrap") = 1 Then
                                pc.TextWrap = True
                            Else
                                pc.TextWrap = False
                            End If
                        End If
                        If Not .IsNull("TypeCode") Then
                            pc.TypeCode = CType(.Item("TypeCode"), ProductChoiceType)
                        End If
                        If Not .IsNull("Html") Then
                            pc.Html = CType(.Item("Html"), String)
                        End If

                    End With
                    ' load the items then in variable length array
                    pc.Items = CatalogServices.ProductChoicesItems.GetItemsForChoice(CStr(pc.ID))
                End If
            End If
            Return pc
        End Function
        ' returns false if the property is Not New

        Public Shared Function CreateNew(ByRef pc As ProductChoice) As Boolean
            ' Inserts a choice. The incoming ID is not sent to ProductChoice_Save, so any ID on pc
            ' is replaced by the new key. False means no positive key came back, and pc is then
            ' left unchanged.
            Dim success As Boolean = False
            Dim BF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim id As Integer = BF.ProductChoice_Save( _
                        pc.PropertyName, _
                        pc.DisplayName, _
                        CType(pc.TypeCode, ProductChoiceType), _
                        pc.IsShared, _
                        pc.TextRows, _
                        pc.TextColumns, _
                        pc.TextWrap, _
                        pc.Html)
            BF.Dispose()
            BF = Nothing
            If id > 0 Then
                pc.ID = id
                success = True
            End If
            Return success
        End Function

        ''' <summary>
        ''' Rewrites the choice row that pc.ID identifies, including IsShared, the text settings and
        ''' Html.
        ''' </summary>
        Public Shared Function Update(ByRef pc As ProductChoice) As Boolean
            Dim success As Boolean = False
            Dim BF As New DataFunctions(WebAppSettings.ConnectionString)
            success = BF.ProductChoice_Update( _
                        pc.ID, _
                        pc.PropertyName, _
                        pc.DisplayName, _
                        CType(pc.TypeCode, ProductChoiceType), _
                        pc.IsShared, _
                        pc.TextRows, _
                        pc.TextColumns, _
                        pc.TextWrap, _
                        pc.Html)

            BF.Dispose()
            BF = Nothing
            Return success
        End Function

        ''' <summary>
        ''' Deletes the choice row by key through ProductChoice_Delete and returns its result.
        ''' </summary>
        Public Shared Function Delete(ByVal id As Integer) As Boolean
            Dim success As Boolean = False
            Dim BF As New DataFunctions(WebAppSettings.ConnectionString)
            success = BF.ProductChoice_Delete(id)
            BF.Dispose()
            BF = Nothing
            Return success
        End Function

        ''' <summary>
        ''' Returns the table from ProductChoices_GetShared, without further processing.
        ''' </summary>
        Public Shared Function GetAllShared() As DataTable
            Dim BF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim dt As DataTable
            dt = BF.ProductChoices_GetShared()
            BF.Dispose()
            BF = Nothing
            Return dt
        End Function


        ''' <summary>
        ''' Builds the product's choices with their items from a single data call. Table 0 holds one
        ''' row per choice, and table 1 holds the items of all those choices, which are split up by
        ''' ChoiceID. If ds is Nothing or has no tables, Nothing is returned.
        ''' </summary>
        Public Shared Function GetChoicesForProduct(ByVal productID As String) As ProductChoice()
            Dim retVal() As ProductChoice
            Try
                ' changed 6.17.04 to use dataset instead of table for more use
                Dim ds As DataSet
                ds = CatalogServices.ProductChoices.GetChoicesForProductAsDataSet(productID)
                If (ds IsNot Nothing) AndAlso (ds.Tables.Count > 0) Then
                    ' One slot per choice row; zero rows gives an empty array.
                    ReDim retVal(ds.Tables(0).Rows.Count - 1)
                    Dim i As Integer
                    Dim pc As ProductChoice
                    With ds.Tables(0)
                        For i = 0 To .Rows.Count - 1
                            pc = New ProductChoice
                            With .Rows(i)
                                If Not .IsNull("ID") Then
                                    pc.ID = CType(.Item("ID"), Integer)
                                End If
                                If Not .IsNull("DisplayName") Then
                                    pc.DisplayName = CType(.Item("DisplayName"), String)
                                End If
                                If Not .IsNull("Shared") Then
                                    If .Item("Shared") = 1 Then
                                        pc.IsShared = True
                                    Else
                                        pc.IsShared = False
                                    End If
                                End If
                                If Not .IsNull("PropertyName") Then
                                    pc.PropertyName = CType(.Item("PropertyName"), String)
                                End If
                                If Not .IsNull("TextColumns") Then
                                    pc.TextColumns = CType(.Item("TextColumns"), Integer)
                                End If
                                If Not .IsNull("TextRows") Then
                                    pc.TextRows = CType(.Item("TextRows"), Integer)
                                End If
                                If Not .IsNull("TextWrap") Then
                                    If .Item("TextWrap") = 1 Then
                                        pc.TextWrap = True
                                    Else
                                        pc.TextWrap = False
                                    End If
                                End If
                                If Not .IsNull("TypeCode") Then
                                    pc.TypeCode = CType(.Item("TypeCode"), ProductChoiceType)
                                End If
                                If Not .IsNull("Html") Then
                                    pc.Html = CType(.Item("Html"), String)
                                End If
                            End With
                            retVal(i) = pc
                            pc = Nothing
                        Next
                    End With
                    ' get the items in the choices and add them as a subtable
                    If ds.Tables.Count > 1 Then
                        Dim idx As Integer
                        Dim idxChoice As Integer
                        For idxChoice = 0 To retVal.Length - 1
                            Dim dv As DataView
                            ' The filter picks out one choice's items, for example "ChoiceID=12",
                            ' sorted by SortOrder, so each Items array is in display order.
                            dv = New DataView(ds.Tables(1), "ChoiceID=" & retVal(idxChoice).ID, "SortOrder", DataViewRowState.CurrentRows)
                            Dim items() As ProductChoiceItem
                            ' The array is attached to the choice before it is filled; the loop
                            ' writes into it through retVal(idxChoice).Items. No matching items
                            ' gives an empty array.
                            ReDim items(dv.Count - 1)
                            retVal(idxChoice).Items = items
                            Dim drv As DataRowView
                            For idx = 0 To dv.Count - 1
                                Dim pci As ProductChoiceItem = New ProductChoiceItem
                                drv = dv.Item(idx)
                                pci.ID = CType(drv.Item("ID"), Integer)
                                pci.ChoiceID = CType(drv.Item("ChoiceID"), Integer)
                                ' Item flags use the same 1 / not-1 rule. Unlike
                                ' GetItemsForChoice, these item columns are read without null
                                ' checks.
                                If drv.Item("Selected") = 1 Then
                                    pci.Selected = True
                                Else
                                    pci.Selected = False
                                End If
                                pci.CostAdjustment = CType(drv.Item("CostAdjustment"), Decimal)
                                pci.DisplayText = CType(drv.Item("DisplayText"), String)
                                pci.DisplayValue = CType(drv.Item("DisplayValue"), String)

                                pci.ImageURL = CType(drv.Item("ImageURL"), String)
                                pci.PriceAdjustment = CType(drv.Item("PriceAdjustment"), Decimal)
                                pci.SortOrder = CType(drv.Item("SortOrder"), Integer)
                                pci.ShippingCostAdjustment = CType(drv.Item("ShippingCostAdjustment"), Decimal)
                                pci.WeightAdjustment = CType(drv.Item("WeightAdjustment"), Decimal)
                                If drv.Item("NullItem") = 1 Then
                                    pci.NullItem = True
                                Else
                                    pci.NullItem = False
                                End If
                                drv = Nothing
                                retVal(idxChoice).Items(idx) = pci
                                pci = Nothing
                            Next
                            dv = Nothing
                        Next
                    End If
                End If
                ds = Nothing
            Catch ex As Exception
                ' Exceptions are written to the trace, and whatever retVal holds at that point is
                ' returned, possibly only partly filled.
                Trace.Write(ex.Message)
            End Try
            Return (retVal)
        End Function


        ''' <summary>
        ''' Uses the same data call as GetChoicesForProduct but keeps only the choice table, with ID
        ''' and SortOrder per row, for the Move methods. It returns Nothing when the call gives no
        ''' tables.
        ''' </summary>
        Public Shared Function GetChoicesForProductAsDataTable(ByVal productID As String) As DataTable
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim dt As DataTable = Nothing
            Dim ds As DataSet
            ds = PF.ProductChoices_GetForProduct(productID)
            If (ds IsNot Nothing) AndAlso (ds.Tables.Count > 0) Then
                dt = ds.Tables(0)
            End If
            ds = Nothing
            PF.Dispose()
            PF = Nothing
            Return dt
        End Function


        ''' <summary>
        ''' Returns the whole ProductChoices_GetForProduct result, including the item table when one
        ''' is present.
        ''' </summary>
        Public Shared Function GetChoicesForProductAsDataSet(ByVal productID As String) As DataSet
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim ds As DataSet
            ds = PF.ProductChoices_GetForProduct(productID)
            PF.Dispose()
            PF = Nothing
            Return ds
        End Function


        ''' <summary>
        ''' Moving a choice within a product is handled by Products.MoveProductChoiceUp.
        ''' </summary>
        Public Shared Function MoveUp(ByVal productID As String, ByVal productChoiceID As Integer) As Boolean

            Return CatalogServices.Products.MoveProductChoiceUp(productID, productChoiceID)
        End Function

        ''' <summary>
        ''' Moving a choice within a product is handled by Products.MoveProductChoiceDown.
        ''' </summary>
        Public Shared Function MoveDown(ByVal productID As String, ByVal productChoiceID As Integer) As Boolean

            Return CatalogServices.Products.MoveProductChoiceDown(productID, productChoiceID)

        End Function
        ''' <summary>
        ''' Forwards to ProductChoicesItems.MoveUp, keeping the item ID as a string.
        ''' </summary>
        Public Shared Function MoveItemUp(ByVal itemID As String, ByVal choiceID As Integer) As Boolean

            Return CatalogServices.ProductChoicesItems.MoveUp(itemID, choiceID)
        End Function

        ''' <summary>
        ''' Forwards to ProductChoicesItems.MoveDown, keeping the item ID as a string.
        ''' </summary>
        Public Shared Function MoveItemDown(ByVal itemID As String, ByVal choiceID As Integer) As Boolean

            Return CatalogServices.ProductChoicesItems.MoveDown(itemID, choiceID)

        End Function
        ' this translates a series of product value id into a dash delimited
        ' ordered key value to be used in the inventory table
        Public Shared Function GenerateInventoryKeyForItemIDs(ByVal ParamArray ids() As Integer) As String
            ' Makes one inventory key from a set of selected item IDs. The IDs are sorted
            ' ascending and joined with dashes, so their order does not matter. For example, (42,
            ' 7, 19) and (19, 42, 7) both give "7-19-42". No IDs gives "".
            Dim s As New StringBuilder
            Dim list As New SortedList
            Dim x As Integer
            Dim i As Integer
            For x = 0 To ids.Length - 1
                ' SortedList.Add throws ArgumentException for a repeated key, so the same ID
                ' passed twice raises an exception instead of producing a key.
                list.Add(ids(x), ids(x))
            Next
            For i = 0 To list.Count - 1
                s.Append(list.GetKey(i))
                ' A dash goes between keys only; the last ID has no trailing separator.
                If i < list.Count - 1 Then
                    s.Append("-")
                End If
            Next
            Return s.ToString
        End Function

        Public Shared Function Clone(ByVal newName As String, ByVal sourceChoiceID As Integer) As Boolean
            Dim success As Boolean = False
            ' A blank name or a key of zero or less returns False without loading anything. Both
            ' conditions are evaluated, because And is used rather than AndAlso.
            If (newName.Trim.Length > 0) And (sourceChoiceID > 0) Then
                Dim requestObject As ProductChoice = CatalogServices.ProductChoices.GetProductChoice(sourceChoiceID)
                If requestObject IsNot Nothing Then
                    ' Only PropertyName is replaced; DisplayName, the type, the text settings and
                    ' IsShared are copied as they are.
                    requestObject.PropertyName = newName
                    ' force save the new property
                    If CatalogServices.ProductChoices.CreateNew(requestObject) Then
                        ' if save success, get the items and copy them to the new option

                        Dim itemList() As ProductChoiceItem
                        ' The items are read again by the source key and re-pointed at the new
                        ' choice before each is inserted, so the source choice keeps its own
                        ' items.
                        itemList = CatalogServices.ProductChoicesItems.GetItemsForChoice(CStr(sourceChoiceID))
                        If itemList IsNot Nothing Then
                            Dim i As Integer
                            For i = 0 To itemList.Length - 1
                                itemList(i).ChoiceID = requestObject.ID
                                CatalogServices.ProductChoicesItems.CreateNew(itemList(i))
                            Next
                        End If
                        itemList = Nothing
                        success = True
                    End If

                End If
            End If
            Return success
        End Function
    End Class

    ''' <summary>
    ''' Shared functions for the items inside a product choice: loading, saving, listing and
    ''' reordering them.
    ''' </summary>
    Public NotInheritable Class ProductChoicesItems

        ''' <summary>
        ''' Private constructor so that ProductChoicesItems is used only through its Shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        '************************************************************************
        ' Used to load a full choice item, this object should never be cached as it
        ' represent a read intensive structure. Better to call this once in most
        ' cases
        '************************************************************************
        Public Shared Function GetProductChoiceItem(ByVal id As Integer) As ProductChoiceItem
            ' Returns the item, or Nothing when no row comes back. Each column is checked for null
            ' and skipped if it is null.
            Dim BF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim dt As DataTable = BF.ProductChoiceItem_Load(id)
            BF.Dispose()
            BF = Nothing
            Dim pci As ProductChoiceItem
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    pci = New ProductChoiceItem
                    pci.ID = id
                    With dt.Rows(0)
                        If Not .IsNull("ChoiceID") Then
                            pci.ChoiceID = CType(.Item("ChoiceID"), Integer)
                        End If
                        If Not .IsNull("Selected") Then
                            If .Item("Selected") = 1 Then
                                pci.Selected = True
                            Else
                                pci.Selected = False
                            End If
                        End If
                        If Not .IsNull("CostAdjustment") Then
                            pci.CostAdjustment = CType(.Item("CostAdjustment"), Decimal)
                        End If
                        If Not .IsNull("DisplayText") Then
                            pci.DisplayText = CType(.Item("DisplayText"), String)
                        End If
                        If Not .IsNull("DisplayValue") Then
                            pci.DisplayValue = CType(.Item("DisplayValue"), String)
                        End If

                        If Not .IsNull("ImageURL") Then
                            pci.ImageURL = CType(.Item("ImageURL"), String)
                        End If
                        If Not .IsNull("PriceAdjustment") Then
                            pci.PriceAdjustment = CType(.Item("PriceAdjustment"), Decimal)
                        End If
                        If Not .IsNull("SortOrder") Then
                            pci.SortOrder = CType(.Item("SortOrder"), Integer)
                        End If
                        If Not .IsNull("ShippingCostAdjustment") Then
                            pci.ShippingCostAdjustment = CType(.Item("ShippingCostAdjustment"), Decimal)
                        End If
                        If Not .IsNull("WeightAdjustment") Then
                            pci.WeightAdjustment = CType(.Item("WeightAdjustment"), Decimal)
                        End If
                        If Not .IsNull("NullItem") Then
                            If .Item("NullItem") = 1 Then
                                pci.NullItem = True
                            Else
                                pci.NullItem = False
                            End If
                        End If
                    End With

                End If
            End If
            Return pci
        End Function

        ''' <summary>
        ''' Inserts an item exactly as given. ChoiceID must already point to the parent choice, and
        ''' SortOrder is stored as it is rather than calculated. The new key is written back on
        ''' success.
        ''' </summary>
        Public Shared Function CreateNew(ByRef pci As ProductChoiceItem) As Boolean
            Dim success As Boolean = False
            Dim BF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim id As Integer = BF.ProductChoiceItem_Save( _
                        pci.ChoiceID, _
                        pci.DisplayText, _
                        pci.DisplayValue, _
                        pci.SortOrder, _
                        pci.Selected, _
                        pci.ImageURL, _
                        pci.PriceAdjustment, _
                        pci.CostAdjustment, _
                        pci.ShippingCostAdjustment, _
                        pci.WeightAdjustment, _
                        pci.NullItem)
            BF.Dispose()
            BF = Nothing
            If id > 0 Then
                pci.ID = id
                success = True
            End If
            Return success
        End Function

        ''' <summary>
        ''' Rewrites every field of the item that pci.ID identifies, including its ChoiceID.
        ''' </summary>
        Public Shared Function Update(ByRef pci As ProductChoiceItem) As Boolean
            Dim success As Boolean = False
            Dim BF As New DataFunctions(WebAppSettings.ConnectionString)
            success = BF.ProductChoiceItem_Update( _
                        pci.ID, _
                        pci.ChoiceID, _
                        pci.DisplayText, _
                        pci.DisplayValue, _
                        pci.SortOrder, _
                        pci.Selected, _
                        pci.ImageURL, _
                        pci.PriceAdjustment, _
                        pci.CostAdjustment, _
                        pci.ShippingCostAdjustment, _
                        pci.WeightAdjustment, _
                        pci.NullItem)
            BF.Dispose()
            BF = Nothing
            Return success
        End Function

        ''' <summary>
        ''' Deletes the item row through ProductChoiceItem_Delete and returns its result.
        ''' </summary>
        Public Shared Function Delete(ByVal id As Integer) As Boolean
            Dim success As Boolean = False
            Dim BF As New DataFunctions(WebAppSettings.ConnectionString)
            success = BF.ProductChoiceItem_Delete(id)
            BF.Dispose()
            BF = Nothing
            Return success
        End Function

        ''' <summary>
        ''' Converts the choice's item rows into an array in table order, checking every column
        ''' except ID for null. Zero rows gives an empty array, and a missing table gives Nothing.
        ''' </summary>
        Public Shared Function GetItemsForChoice(ByVal ChoiceID As String) As ProductChoiceItem()
            Dim result() As ProductChoiceItem
            Try

                Dim dt As DataTable
                dt = GetItemsForChoiceAsDataTable(ChoiceID)
                If dt IsNot Nothing Then
                    ReDim result(dt.Rows.Count - 1)
                    Dim i As Integer
                    Dim pci As ProductChoiceItem
                    With dt
                        For i = 0 To .Rows.Count - 1
                            pci = New ProductChoiceItem
                            With .Rows(i)
                                pci.ID = CType(.Item("ID"), Integer)

                                If Not .IsNull("ChoiceID") Then
                                    pci.ChoiceID = CType(.Item("ChoiceID"), Integer)
                                End If

                                If Not .IsNull("Selected") Then
                                    If .Item("Selected") = 1 Then
                                        pci.Selected = True
                                    Else
                                        pci.Selected = False
                                    End If
                                End If
                                If Not .IsNull("CostAdjustment") Then
                                    pci.CostAdjustment = CType(.Item("CostAdjustment"), Decimal)
                                End If
                                If Not .IsNull("DisplayText") Then
                                    pci.DisplayText = CType(.Item("DisplayText"), String)
                                End If
                                If Not .IsNull("DisplayValue") Then
                                    pci.DisplayValue = CType(.Item("DisplayValue"), String)
                                End If

                                If Not .IsNull("ImageURL") Then
                                    pci.ImageURL = CType(.Item("ImageURL"), String)
                                End If
                                If Not .IsNull("PriceAdjustment") Then
                                    pci.PriceAdjustment = CType(.Item("PriceAdjustment"), Decimal)
                                End If
                                If Not .IsNull("SortOrder") Then
                                    pci.SortOrder = CType(.Item("SortOrder"), Integer)
                                End If
                                If Not .IsNull("ShippingCostAdjustment") Then
                                    pci.ShippingCostAdjustment = CType(.Item("ShippingCostAdjustment"), Decimal)
                                End If
                                If Not .IsNull("WeightAdjustment") Then
                                    pci.WeightAdjustment = CType(.Item("WeightAdjustment"), Decimal)
                                End If
                                If Not .IsNull("NullItem") Then
                                    If .Item("NullItem") = 1 Then
                                        pci.NullItem = True
                                    Else
                                        pci.NullItem = False
                                    End If
                                End If
                            End With
                            result(i) = pci
                            pci = Nothing
                        Next
                    End With
                End If
                dt = Nothing
            Catch ex As Exception
                ' Exceptions are written to the trace, and the array is returned as it stands,
                ' possibly with empty slots.
                Trace.Write(ex.Message)
            End Try
            Return result
        End Function

        ''' <summary>
        ''' The string key is converted with CType, so a value that is not numeric raises an
        ''' exception here.
        ''' </summary>
        Public Shared Function GetItemsForChoiceAsDataTable(ByVal choiceID As String) As DataTable
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim dt As DataTable

            dt = PF.ProductChoiceItem_GetForChoice(CType(choiceID, Integer))

            PF.Dispose()
            PF = Nothing

            Return dt
        End Function

        ''' <summary>
        ''' Moves an item one place earlier by swapping SortOrder values with the item above. The
        ''' item ID arrives as a string and is compared with each row's ID through late binding.
        ''' </summary>
        Public Shared Function MoveUp(ByVal id As String, ByVal choiceID As Integer) As Boolean
            Dim success As Boolean = False
            Dim dt As New DataTable
            dt = GetItemsForChoiceAsDataTable(CStr(choiceID))
            If dt IsNot Nothing Then
                Dim currentSortOrder As Integer = 0
                Dim upperID As Integer = 0
                Dim upperSortOrder As Integer = 0
                Dim foundTarget As Boolean = False

                Dim dr As DataRow
                Dim idx As Integer
                For idx = 0 To dt.Rows.Count - 1
                    dr = dt.Rows(idx)
                    If dr.Item("ID") = id Then
                        currentSortOrder = CInt(dr.Item("SortOrder"))
                        foundTarget = True
                    Else
                        If foundTarget = False Then
                            upperSortOrder = CInt(dr.Item("SortOrder"))
                            upperID = CInt(dr.Item("ID"))
                        End If
                    End If
                Next

                ' SortOrder 1 is treated as the top of the list, so an item already there returns
                ' False without any writes.
                If (foundTarget = True) And (currentSortOrder > 1) Then
                    If dt.Rows.Count > 1 Then
                        ' Integer keys are turned back into strings because UpdateSortOrder takes
                        ' a string ID.
                        success = ProductChoicesItems.UpdateSortOrder(CType(upperID, String), currentSortOrder)
                        success = ProductChoicesItems.UpdateSortOrder(id, upperSortOrder) And success
                    End If
                End If

            End If
            Return success
        End Function

        ''' <summary>
        ''' Look-ahead scan: the row after the target supplies lowerID and lowerSortOrder. The last
        ''' item cannot move down and returns False.
        ''' </summary>
        Public Shared Function MoveDown(ByVal id As String, ByVal choiceID As Integer) As Boolean
            Dim success As Boolean = False
            Dim dt As New DataTable
            dt = GetItemsForChoiceAsDataTable(CStr(choiceID))
            If dt IsNot Nothing Then
                Dim currentSortOrder As Integer = 0
                Dim lowerSortOrder As Integer = 0
                Dim lowerID As Integer = 0
                Dim foundTarget As Boolean = False
                Dim getNext As Boolean = False
                Dim dr As DataRow
                Dim idx As Integer
                For idx = 0 To dt.Rows.Count - 1
                    dr = dt.Rows(idx)
                    If getNext = True Then
                        lowerID = CInt(dr.Item("ID"))
                        lowerSortOrder = CInt(dr.Item("SortOrder"))
                        getNext = False
                        foundTarget = True
                    End If
                    If dr.Item("ID") = id Then
                        currentSortOrder = CInt(dr.Item("SortOrder"))
                        getNext = True
                    End If
                Next
                If (foundTarget = True) Then
                    If dt.Rows.Count > 1 Then
                        success = ProductChoicesItems.UpdateSortOrder(id, lowerSortOrder)
                        success = ProductChoicesItems.UpdateSortOrder(CType(lowerID, String), currentSortOrder) And success
                    End If
                End If
            End If
            Return success
        End Function

        ''' <summary>
        ''' Converts the string ID back to an integer and writes one SortOrder value. A conversion
        ''' error or data error is written to the trace and returns False.
        ''' </summary>
        Private Shared Function UpdateSortOrder(ByVal id As String, ByVal sortOrder As Integer) As Boolean
            Dim success As Boolean = False
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Try
                success = PF.ProductChoiceItem_UpdateSortOrder(CType(id, Integer), sortOrder)
            Catch ex As Exception
                Trace.Write(ex.Message)
            End Try

            PF.Dispose()
            PF = Nothing
            Return success
        End Function


    End Class

    ''' <summary>
    ''' Shared functions for a product's extra image records.
    ''' </summary>
    Public NotInheritable Class ProductImages

        ''' <summary>
        ''' Private constructor so that ProductImages is used only through its Shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns the image record, or Nothing when there is no row. Null columns keep their
        ''' defaults.
        ''' </summary>
        Public Shared Function GetProductImage(ByVal imageID As Integer) As ProductImage
            Dim BF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim dt As DataTable = BF.ProductImage_Load(imageID)
            BF.Dispose()
            BF = Nothing
            Dim pi As ProductImage
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    pi = New ProductImage
                    pi.ID = imageID
                    With dt.Rows(0)
                        If Not .IsNull("ProductID") Then
                            pi.ProductID = CType(.Item("ProductID"), String)
                        End If
                        If Not .IsNull("FileName") Then
                            pi.FileName = CType(.Item("FileName"), String)
                        End If
                        If Not .IsNull("Caption") Then
                            pi.Caption = CType(.Item("Caption"), String)
                        End If
                    End With

                End If
            End If
            Return pi
        End Function

        ''' <summary>
        ''' Inserts the record and writes the new key into pi. Only database data is written; no
        ''' image file is touched.
        ''' </summary>
        Public Shared Function CreateNewProductImage(ByRef pi As ProductImage) As Boolean
            Dim success As Boolean = False
            Dim BF As New DataFunctions(WebAppSettings.ConnectionString)

            Dim id As Integer = BF.ProductImage_Save(pi.ProductID, pi.FileName, pi.Caption)
            BF.Dispose()
            BF = Nothing
            If id > 0 Then
                pi.ID = id
                success = True
            End If
            Return success
        End Function

        ''' <summary>
        ''' Rewrites the product, file name and caption of the image that pi.ID identifies.
        ''' </summary>
        Public Shared Function Update(ByRef pi As ProductImage) As Boolean
            Dim success As Boolean = False
            Dim BF As New DataFunctions(WebAppSettings.ConnectionString)

            success = BF.ProductImage_Update(pi.ID, pi.ProductID, pi.FileName, pi.Caption)

            BF.Dispose()
            BF = Nothing
            Return success
        End Function

        ''' <summary>
        ''' Deletes the image record by key. No file on disk is removed here.
        ''' </summary>
        Public Shared Function Delete(ByVal imageID As Integer) As Boolean
            Dim success As Boolean = False
            Dim BF As New DataFunctions(WebAppSettings.ConnectionString)
            success = BF.ProductImage_Delete(imageID)
            BF.Dispose()
            BF = Nothing
            Return success
        End Function

    End Class

    '  --------------------------- PRODUCT INVENTORY ----------------------------------------

    Public NotInheritable Class ProductInventory

        ''' <summary>
        ''' Private constructor so that ProductInventory is used only through its Shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Loads the product's inventory keys as an array. Zero rows gives an empty array, which
        ''' EvaluateInventoryStatus treats like having no keys. ProductID, InventoryKey and Qty are
        ''' read without null checks; SKU is optional.
        ''' </summary>
        Public Shared Function GetInventoryForProduct(ByVal productID As String) As ProductInventoryKey()
            Dim result() As ProductInventoryKey
            Try

                Dim dt As DataTable
                dt = ProductInventory.GetInventoryForProductAsDataTable(productID)
                If dt IsNot Nothing Then
                    ReDim result(dt.Rows.Count - 1)
                    Dim i As Integer
                    Dim pik As ProductInventoryKey
                    With dt
                        For i = 0 To .Rows.Count - 1
                            pik = New ProductInventoryKey
                            With .Rows(i)
                                pik.ProductID = CType(.Item("ProductID"), String)
                                pik.InventoryKey = CType(.Item("InventoryKey"), String)
                                pik.Qty = CType(.Item("Qty"), Integer)
                                If Not .IsNull("SKU") Then
                                    pik.SKU = CType(.Item("SKU"), String)
                                End If
                            End With
                            result(i) = pik

                            pik = Nothing

                        Next
                    End With
                End If
                dt = Nothing
            Catch ex As Exception
                ' On an exception the error goes to the trace, and the array is returned as far as
                ' it was filled.
                Trace.Write(ex.Message)
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Returns the raw inventory rows for one product.
        ''' </summary>
        Public Shared Function GetInventoryForProductAsDataTable(ByVal productID As String) As DataTable
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim dt As DataTable

            dt = PF.ProductInventory_GetByProductID(productID)

            PF.Dispose()
            PF = Nothing

            Return dt
        End Function


        '************************************************************************
        ' Creates a new inventory key record for a product
        '************************************************************************
        Public Shared Function CreateNew(ByRef pik As ProductInventoryKey) As Boolean
            ' Forwards the fields of the object to the overload below.
            Return CreateNew(pik.ProductID, pik.InventoryKey, pik.Qty, pik.SKU)

        End Function


        ''' <summary>
        ''' Inserts one inventory key row; the key string is typically produced by
        ''' ProductChoices.GenerateInventoryKeyForItemIDs.
        ''' </summary>
        Public Shared Function CreateNew(ByVal productID As String, ByVal inventoryKey As String, ByVal qty As Integer, ByVal sku As String) As Boolean
            Dim success As Boolean = False

            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            success = PF.ProductInventory_Save(productID, inventoryKey, qty, sku)
            PF.Dispose()
            PF = Nothing

            Return success
        End Function

        ''' <summary>
        ''' Forwards the fields of the object to the overload below.
        ''' </summary>
        Public Shared Function Update(ByRef pik As ProductInventoryKey) As Boolean
            Return Update(pik.ProductID, pik.InventoryKey, pik.Qty, pik.SKU)
        End Function

        ''' <summary>
        ''' Updates the row identified by the product and the inventory key string, setting a new
        ''' quantity and SKU.
        ''' </summary>
        Public Shared Function Update(ByVal productID As String, ByVal inventoryKey As String, ByVal qty As Integer, ByVal sku As String) As Boolean


            Dim success As Boolean = False
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            success = PF.ProductInventory_Update(productID, inventoryKey, qty, sku)
            PF.Dispose()
            PF = Nothing

            Return success
        End Function

        ' deletes all the keys associated with the product
        ' but not the inventory levels withing the product
        ' should be called in conjunction with the Product Update to
        ' reset the level keys and available inventory
        Public Shared Function DeleteForProduct(ByVal productID As String) As Boolean

            ' Removes every inventory key row for the product through
            ' ProductInventory_DeleteByProductID. Products.AddProductChoiceByID calls this when a
            ' radio-button-list or multiple-choice choice is linked.
            Dim success As Boolean = False
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            success = PF.ProductInventory_DeleteByProductID(productID)
            PF.Dispose()
            PF = Nothing

            Return success
        End Function

        ''' <summary>
        ''' Builds and sends a plain-text low-stock e-mail. Lines from the first table have the form
        ''' "ID, ProductName, InventoryAvailableQty", for example "W1, Widget, 2". Lines from the
        ''' second table add the inventory key or SKU and its quantity.
        ''' </summary>
        Public Shared Function EmailLowStockReport(ByVal recipientEmail As String) As Boolean
            Dim success As Boolean = False
            Try

                Dim msg As New Mail.MailMessage
                msg.BodyFormat = Mail.MailFormat.Text
                msg.From = WebAppSettings.ContactEmail
                ' If WebAppSettings.ContactEmail is empty, the recipient address is also used as
                ' the sender.
                If (msg.From.Length < 1) Then
                    msg.From = recipientEmail
                End If
                msg.To = recipientEmail
                msg.Subject = "Low Stock Report From " & WebAppSettings.SiteName

                Dim body As New StringBuilder
                body.Append("The following are low in stock or out of stock:")
                body.Append(vbCrLf)
                body.Append(vbCrLf)

                Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
                Dim dt As DataSet
                dt = PF.ProductInventory_LowStockReport()
                PF.Dispose()
                PF = Nothing

                Dim idx As Integer
                If dt IsNot Nothing Then
                    ' The "none found" text is written only when the report returns no tables. A
                    ' first table with zero rows leaves just the heading in the body.
                    If dt.Tables.Count < 1 Then
                        body.Append("No out of stock items found.")
                    Else
                        With dt.Tables(0)
                            For idx = 0 To .Rows.Count - 1
                                body.Append(.Rows(idx).Item("ID"))
                                body.Append(", ")
                                body.Append(.Rows(idx).Item("ProductName"))
                                body.Append(", ")
                                body.Append(.Rows(idx).Item("InventoryAvailableQty"))
                                body.Append(" " & vbCrLf)
                            Next
                        End With

                        If dt.Tables.Count > 1 Then
                            body.Append(" " & vbCrLf)
                            With dt.Tables(1)
                                Dim invKey As String
                                Dim invSKU As String
                                For idx = 0 To .Rows.Count - 1
                                    body.Append(.Rows(idx).Item("ID"))
                                    body.Append(", ")
                                    body.Append(.Rows(idx).Item("ProductName"))
                                    body.Append(", ")
                                    invKey = CType(.Rows(idx).Item("InventoryKey"), String)
                                    If Not .Rows(idx).IsNull("SKU") Then
                                        invSKU = CType(.Rows(idx).Item("sku"), String)
                                        ' A non-empty SKU is shown in place of the raw inventory
                                        ' key, which is usually easier for a person to read than
                                        ' the dash-joined item IDs.
                                        If invSKU.Length > 0 Then
                                            invKey = invSKU
                                        End If
                                    End If
                                    body.Append(invKey)
                                    body.Append(", ")
                                    body.Append(.Rows(idx).Item("Qty"))
                                    body.Append(" " & vbCrLf)
                                Next
                            End With
                        End If
                    End If
                Else
                    body.Append("No out of stock items found.")
                End If
                dt.Dispose()
                dt = Nothing
                msg.Body = body.ToString
                success = MailServices.SendMail(msg)
            Catch ex As Exception
                ' Any failure, including while building the body or sending, is written to the
                ' event log, and False is returned without a retry.
                EventLog.LogEvent(ex)
                success = False
            End Try
            Return success
        End Function
        ' relies on proc   ProductInventory_AdjustProductQty
        Public Shared Function AdjustProductInventory(ByVal productID As String, ByVal adjustment As Integer) As Boolean
            ' Applies a relative change to the product's base quantity, for example -2 after two
            ' units are sold. It then reloads, re-evaluates and saves the product. The result only
            ' reflects the adjustment call.
            Dim success As Boolean = False

            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            success = PF.ProductInventory_AdjustProductQty(productID, adjustment)
            PF.Dispose()

            PF = Nothing
            Call Products.EvaluateInventoryStatusAndUpdate(productID)
            Return success
        End Function

        ''' <summary>
        ''' Same as AdjustProductInventory, but changes the quantity of one inventory key; the
        ''' product's total is recomputed during re-evaluation.
        ''' </summary>
        Public Shared Function AdjustProductKeyInventory(ByVal productID As String, ByVal inventoryKey As String, ByVal adjustment As Integer) As Boolean
            Dim success As Boolean = False

            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            success = PF.ProductInventory_AdjustProductKeyQty(productID, inventoryKey, adjustment)
            PF.Dispose()

            PF = Nothing
            Call Products.EvaluateInventoryStatusAndUpdate(productID)
            Return success
        End Function

        ''' <summary>
        ''' Sets an absolute base quantity instead of a relative one, then re-evaluates and saves
        ''' the product's status.
        ''' </summary>
        Public Shared Function SetProductInventoryTo(ByVal productID As String, ByVal qty As Integer) As Boolean
            Dim success As Boolean = False
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            success = PF.Product_SetInventoryTo(productID, qty)
            PF.Dispose()

            PF = Nothing
            Call Products.EvaluateInventoryStatusAndUpdate(productID)
            Return success
        End Function

    End Class

    '  --------------------------- PRODUCT REVIEWS ----------------------------------------
    Public NotInheritable Class ProductReviews

        ''' <summary>
        ''' Private constructor so that ProductReviews is used only through its Shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns the review, or Nothing when there is no row. Approved uses the 1 / not-1 rule,
        ''' and null columns keep their defaults.
        ''' </summary>
        Public Shared Function GetReview(ByVal reviewID As Integer) As ProductReview
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim review As ProductReview

            Dim dt As DataTable
            dt = PF.ProductReview_Load(reviewID)
            PF.Dispose()
            PF = Nothing
            If (dt IsNot Nothing) AndAlso (dt.Rows.Count > 0) Then
                review = New ProductReview
                review.ID = reviewID
                With dt.Rows(0)
                    If Not .IsNull("UserID") Then
                        review.UserID = CType(.Item("UserID"), Integer)
                    End If
                    If Not .IsNull("ProductID") Then
                        review.ProductID = CType(.Item("ProductID"), String)
                    End If
                    If Not .IsNull("ReviewDate") Then
                        review.ReviewDate = CType(.Item("ReviewDate"), Date)
                    End If
                    If Not .IsNull("Rating") Then
                        review.Rating = CType(.Item("Rating"), Integer)
                    End If
                    If Not .IsNull("Karma") Then
                        review.Karma = CType(.Item("Karma"), Integer)
                    End If
                    If Not .IsNull("Description") Then
                        review.Description = CType(.Item("Description"), String)
                    End If
                    If Not .IsNull("Approved") Then
                        If .Item("Approved") = 1 Then
                            review.Approved = True
                        Else
                            review.Approved = False
                        End If
                    End If
                End With
            End If
            Return review
        End Function

        ''' <summary>
        ''' Inserts the review and writes the new key back into review.ID when a positive key is
        ''' returned.
        ''' </summary>
        Public Shared Function CreateNew(ByRef review As ProductReview) As Boolean
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim reviewID As Integer
            Dim success As Boolean = False
            reviewID = PF.ProductReview_Save( _
                       review.ProductID, _
                       review.UserID, _
                       review.ReviewDate, _
                       review.Rating, _
                       review.Karma, _
                       review.Description, _
                       review.Approved)
            PF.Dispose()
            PF = Nothing
            If reviewID > 0 Then
                review.ID = reviewID
                success = True
            End If
            Return success
        End Function

        ''' <summary>
        ''' Rewrites every field of the review that review.ID identifies.
        ''' </summary>
        Public Shared Function Update(ByRef review As ProductReview) As Boolean
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim success As Boolean = False
            success = PF.ProductReview_Update( _
                      review.ID, _
                      review.ProductID, _
                      review.UserID, _
                      review.ReviewDate, _
                      review.Rating, _
                      review.Karma, _
                      review.Description, _
                      review.Approved)

            PF.Dispose()
            PF = Nothing
            Return success
        End Function

        ' This process could be called by any # of users. it 
        ' is only useful for a site with forum software linked
        Public Shared Function UpdateKarma(ByRef reviewID As Integer, ByVal karmaModifier As Integer) As Boolean
            ' Passes a relative change to the review's karma to the data layer. reviewID is taken
            ' ByRef but is not changed here.
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim success As Boolean = False
            success = PF.ProductReview_UpdateKarma(reviewID, karmaModifier)

            PF.Dispose()
            PF = Nothing
            Return success
        End Function

        ''' <summary>
        ''' Approves by loading the full review, setting Approved and rewriting every field, so the
        ''' other fields are written back with the values just loaded.
        ''' </summary>
        Public Shared Function ApproveReview(ByVal reviewID As Integer) As Boolean
            Dim success As Boolean = False
            Try
                Dim review As ProductReview
                review = CatalogServices.ProductReviews.GetReview(reviewID)
                If review IsNot Nothing Then
                    review.Approved = True
                    success = CatalogServices.ProductReviews.Update(review)
                End If
            Catch ex As Exception
                success = False
            End Try
            Return success
        End Function


        ''' <summary>
        ''' Deletes the review by key through ProductReview_Delete.
        ''' </summary>
        Public Shared Function Delete(ByVal reviewID As Integer) As Boolean
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim success As Boolean = False
            success = PF.ProductReview_Delete(reviewID)
            PF.Dispose()
            PF = Nothing
            Return success
        End Function

        ''' <summary>
        ''' showNotApproved is passed to the data layer, which decides whether unapproved reviews
        ''' are included.
        ''' </summary>
        Public Shared Function GetForProduct(ByVal productID As String, ByVal showNotApproved As Boolean) As DataSet
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim ds As DataSet
            ds = PF.ProductReview_GetByProduct(productID, showNotApproved)
            PF.Dispose()
            PF = Nothing
            Return ds
        End Function

        ''' <summary>
        ''' Reviews by one user; showNotApproved is passed on as it is.
        ''' </summary>
        Public Shared Function GetForUser(ByVal userID As Integer, ByVal showNotApproved As Boolean) As DataSet
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim ds As DataSet

            ds = PF.ProductReview_GetByUser(userID, showNotApproved)

            PF.Dispose()
            PF = Nothing
            Return ds
        End Function


        ''' <summary>
        ''' Returns the table from ProductReview_GetNotApproved, without further processing.
        ''' </summary>
        Public Shared Function GetNotApprovedReviews() As DataSet
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim ds As DataSet
            ds = PF.ProductReview_GetNotApproved()
            PF.Dispose()
            PF = Nothing
            Return ds
        End Function

    End Class

    ''' <summary>
    ''' Shared functions for quantity-based price breaks of a product.
    ''' </summary>
    Public NotInheritable Class ProductVolumeDiscounts

        ''' <summary>
        ''' Private constructor so that ProductVolumeDiscounts is used only through its Shared
        ''' members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Inserts one quantity and price pair. The new key is only checked for being positive and
        ''' is not returned to the caller.
        ''' </summary>
        Public Shared Function CreateNew(ByVal productID As String, ByVal qty As Integer, ByVal price As Decimal) As Boolean
            Dim vID As Integer
            Dim success As Boolean = False
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            vID = PF.ProductVolumeDiscounts_Save(productID, qty, price)
            PF.Dispose()
            PF = Nothing
            If vID > 0 Then
                success = True
            End If
            Return success
        End Function

        ''' <summary>
        ''' Rewrites the discount row that id identifies.
        ''' </summary>
        Public Shared Function Update(ByVal id As Integer, ByVal productID As String, ByVal qty As Integer, ByVal price As Decimal) As Boolean
            Dim success As Boolean = False
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            success = PF.ProductVolumeDiscounts_Update(id, productID, qty, price)
            PF.Dispose()
            PF = Nothing
            Return success
        End Function

        ''' <summary>
        ''' Deletes one discount row by key.
        ''' </summary>
        Public Shared Function Delete(ByVal id As Integer) As Boolean
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim success As Boolean = False
            success = PF.ProductVolumeDiscounts_Delete(id)
            PF.Dispose()
            PF = Nothing
            Return success
        End Function

        ''' <summary>
        ''' Returns the product's discounts. CopyVolumePricesToProduct reads Qty and Price from the
        ''' first table.
        ''' </summary>
        Public Shared Function GetForProduct(ByVal productID As String) As DataSet
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim ds As DataSet
            ds = PF.ProductVolumeDiscounts_GetByProduct(productID)
            PF.Dispose()
            PF = Nothing
            Return ds
        End Function

        ''' <summary>
        ''' The arguments are passed to the data layer in the order product then quantity, the
        ''' reverse of this method's parameter order.
        ''' </summary>
        Public Shared Function GetByQtyForProduct(ByVal qty As Integer, ByVal productID As String) As DataSet
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim ds As DataSet
            ds = PF.ProductVolumeDiscounts_GetByQtyForProduct(productID, qty)
            PF.Dispose()
            PF = Nothing
            Return ds
        End Function
    End Class

    ''' <summary>
    ''' Shared functions for the category tree: links, create and update, ordering, tree listing and
    ''' the products a category shows.
    ''' </summary>
    Public NotInheritable Class Categories

        ''' <summary>
        ''' Private constructor so that Categories is used only through its Shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        '****************************************************************
        ' creates a link tag to the category page
        ' or to the custom page url of the category
        '****************************************************************
        Public Shared Function GenerateCategoryLinkTag(ByVal categoryID As Integer, ByVal categoryName As String, ByVal useCustomMode As Integer, ByVal customURL As String, ByVal openInNewWindow As Integer) As String
            ' Builds an anchor tag. With useCustomMode = 1, the href is customURL and
            ' target="_blank" is added when openInNewWindow = 1. Otherwise it links to
            ' category.aspx, for example categoryID 7 named Tools gives <a
            ' href="category.aspx?categoryID=7" title="Tools">Tools</a>.
            Dim str As New StringBuilder
            str.Append("<a href=""")
            If useCustomMode = 1 Then
                ' then based on the open in new window attribute, add a target or just close the tag
                str.Append(customURL)
                If openInNewWindow = 1 Then
                    str.Append(""" target=""_blank"">")
                Else
                    str.Append(""">")
                End If
            Else
                str.Append("category.aspx?categoryID=")
                str.Append(CType(categoryID, String))
                str.Append(""" title=""")
                ' Only the title attribute goes through HttpUtility.HtmlEncode; the link text
                ' below is appended as it was passed in.
                str.Append(HttpUtility.HtmlEncode(categoryName))
                str.Append(""">")
            End If
            str.Append(categoryName)
            str.Append("</a>")
            Return str.ToString
        End Function

        ''' <summary>
        ''' Same markup as GenerateCategoryLinkTag, but it reads the settings from the Category and
        ''' uses MetaTitle rather than Name for the title attribute.
        ''' </summary>
        Public Shared Function GenerateCategoryLinkTagByCategory(ByRef c As Category) As String
            Dim str As New StringBuilder
            str.Append("<a href=""")
            If c.CustomPageOn Then
                ' then based on the open in new window attribute, add a target or just close the tag
                str.Append(c.CustomPageURL)
                If c.CustomPageOpenInNewWindow Then
                    str.Append(""" target=""_blank"">")
                Else
                    str.Append(""">")
                End If
            Else
                str.Append("category.aspx?categoryID=")
                str.Append(CType(c.ID, String))
                str.Append(""" title=""")
                str.Append(HttpUtility.HtmlEncode(c.MetaTitle))
                str.Append(""">")
            End If
            str.Append(c.Name)
            str.Append("</a>")
            Return str.ToString
        End Function

        '****************************************************************
        ' creates a new category and returns it
        ' the parameter object can be used instead to return the
        ' same resources as the return object.
        '****************************************************************
        Public Shared Function CreateNewCategory(ByVal name As String, ByVal parentID As Integer) As Category
            ' Creates a category with meta fields copied from the name, a grid display and manual
            ' product selection. If the save fails or throws, the separately created blank
            ' Category is returned instead of Nothing.
            Dim newCategory As New Category
            Dim requestCategory As New Category
            requestCategory.Name = name
            requestCategory.ParentID = parentID
            requestCategory.Description = ""
            requestCategory.MetaDescription = name
            requestCategory.MetaKeywords = name
            requestCategory.MetaTitle = name

            requestCategory.DisplayType = CategoryDisplayType.Grid
            requestCategory.SourceType = CategorySourceType.Manual
            Try
                If CatalogServices.Categories.SaveCategory(requestCategory) Then
                    newCategory = requestCategory
                End If
            Catch ex As Exception
                Trace.Write(ex.Message)
            End Try
            requestCategory = Nothing
            Return newCategory
        End Function

        '****************************************************************
        ' creates a new category and does not return a Category
        ' used for import settings. The Category object is stored in the
        ' request object.
        '****************************************************************
        Public Shared Function CreateNewCategory(ByRef requestCategory As Category) As Boolean
            ' Saves a category the caller has already filled in. On success the caller's object
            ' receives its new ID and SortOrder.
            Dim success As Boolean = False
            success = CatalogServices.Categories.SaveCategory(requestCategory)
            Return success
        End Function


        ''' <summary>
        ''' Checks the name against the parent's direct children only. The comparison ignores case
        ''' and surrounding spaces, so " Tools " matches "tools".
        ''' </summary>
        Public Shared Function CategoryNameAlreadyExists(ByVal categoryName As String, ByVal parentID As Integer) As Boolean
            Dim formattedName As String
            Dim dt As DataTable
            Dim doesExist As Boolean = False
            formattedName = categoryName.Trim.ToLower
            dt = CatalogServices.Categories.ListChildCategories(parentID)

            If dt IsNot Nothing Then
                Dim tmpName As String
                Dim idx As Integer
                For idx = 0 To dt.Rows.Count - 1
                    tmpName = CType(dt.Rows(idx).Item("Name"), String)
                    tmpName = tmpName.Trim.ToLower
                    If formattedName = tmpName Then
                        doesExist = True
                        Exit For
                    End If
                    tmpName = Nothing
                Next
            End If

            Return doesExist
        End Function
        '****************************************************************
        ' saves the catalog object
        '****************************************************************
        Private Shared Function SaveCategory(ByRef c As Category) As Boolean

            ' Inserts a category at the end of its siblings. SortOrder is the last sibling's
            ' SortOrder plus one, or 1 when there are no siblings, and any SortOrder already on c
            ' is ignored. For example, siblings at 1, 2, 3 give 4.
            Dim id As Integer
            Dim sortOrder As Integer = 1
            Dim dt As DataTable = CatalogServices.Categories.ListChildCategories(c.ParentID)
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    ' set the sort order to the next avail high
                    sortOrder = CType(dt.Rows(dt.Rows.Count - 1).Item("SortOrder"), Integer) + 1
                End If
            End If

            id = -1
            Dim DF As New DataFunctions(WebAppSettings.ConnectionString)
            id = DF.Category_Save(c.Name, _
                               c.Description, _
                               CStr(c.ParentID), _
                               sortOrder, _
                               c.GridColumns, _
                               c.GridRows, _
                               c.MetaKeywords, _
                               c.MetaDescription, _
                               c.ImageURL, _
                               c.DisplayType, _
                               c.SourceType, _
                               c.DisplaySortOrder, _
                               c.ListSize, _
                               c.DetailListSize, _
                               c.MetaTitle, _
                               c.PriceRangeLow, _
                               c.PriceRangeHigh, _
                               c.ManufacturerID, _
                               c.VendorID, _
                               c.TypeID, _
                               c.ShowTitle, _
                               c.ShowDescription, _
                               c.BannerImageURL, _
                               c.LatestProductCount, _
                               c.CustomPageOn, _
                               c.CustomPageURL, _
                               c.CustomPageOpenInNewWindow, _
                               c.MenuOffImageURL, _
                               c.MenuOnImageURL, _
                               c.FeaturedProductID, _
                               c.ShowInTopMenu, _
                               c.Hidden)
            DF.Dispose()
            DF = Nothing
            ' A key below 1 means the insert failed, and c is left unchanged. Otherwise the new ID
            ' and the calculated SortOrder are written into c.
            If id < 1 Then
                SaveCategory = False
            Else
                c.ID = id
                c.SortOrder = sortOrder
                SaveCategory = True
            End If
        End Function


        '****************************************************************
        ' lists all categories in the database
        ' relies on   CoreCategory_GetChildCategories
        ' returns a datatable with the list of categories
        '****************************************************************
        Public Shared Function ListAllCategories() As DataTable
            ' Passes -1 as the parent key to Category_GetChildCategories. Which rows that returns
            ' is decided by the data layer.
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim dt As DataTable
            dt = PF.Category_GetChildCategories(-1)
            PF.Dispose()
            PF = Nothing
            Return dt
        End Function


        '****************************************************************
        ' lists all categories in the database that are under a parent
        ' parent may contain some, all or none of the children categories
        '
        ' relies on   CoreCategory_GetChildCategories
        ' returns a datatable with the list of categories
        '****************************************************************
        Public Shared Function ListChildCategories(ByVal parentID As Integer) As DataTable
            ' Returns the direct children of one parent. SaveCategory, CategoryNameAlreadyExists,
            ' LoadLevels and the Move methods all read this table in row order.
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim dt As DataTable
            dt = PF.Category_GetChildCategories(parentID)
            PF.Dispose()
            PF = Nothing
            Return dt
        End Function

        '****************************************************************
        ' Gets the neighbor categories of the category
        '****************************************************************
        Public Shared Function ListNeighborCategories(ByVal categoryID As Integer) As DataSet
            ' Returns the DataSet from Category_GetNeighborCategories, without further processing.
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim ds As DataSet
            ds = PF.Category_GetNeighborCategories(categoryID)
            PF.Dispose()
            PF = Nothing
            Return ds
        End Function


        '****************************************************************
        ' returns a list of all categories in a treeview format
        ' this is useful for the catalog maintenance page when editing
        ' you can find the item faster
        '****************************************************************
        Public Shared Function GetFullCategoryTree() As DataTable
            ' Flattens the whole tree into id, name and depth rows in depth-first order, starting
            ' from parent 0 at depth 0. For example, A with child B gives A at depth 0 followed by
            ' B at depth 1, which a list can indent by depth.
            Dim dt As New DataTable
            dt.Columns.Add("id", System.Type.GetType("System.Int32"))
            dt.Columns.Add("name", System.Type.GetType("System.String"))
            dt.Columns.Add("depth", System.Type.GetType("System.Int32"))
            ' begin recursive loading of the tree
            LoadLevels(0, 0, dt)
            Return dt
        End Function

        '****************************************************************
        ' Private recursive function to fill in the list of categories
        '
        '****************************************************************
        Private Shared Sub LoadLevels(ByVal categoryID As Integer, ByVal depth As Integer, ByRef tree As DataTable)
            ' Adds each child as a row and then recurses into that child before moving to the next
            ' sibling, which produces pre-order output. Recursion stops at categories with no
            ' children. The parent links must not form a loop.
            Dim dt As DataTable
            dt = CatalogServices.Categories.ListChildCategories(categoryID)

            Dim i As Integer
            For i = 0 To dt.Rows.Count - 1
                Dim dr As DataRow
                dr = tree.NewRow
                dr.Item("id") = dt.Rows(i).Item("id")
                dr.Item("name") = dt.Rows(i).Item("name")
                dr.Item("depth") = depth
                tree.Rows.Add(dr)
                dr = Nothing
                Dim c As Category
                ' Each child is loaded in full only to get its ID for the recursive call, so the
                ' cost is one extra query per category.
                c = CatalogServices.Categories.GetCategory(CType(dt.Rows(i).Item("id"), Integer))
                If c IsNot Nothing Then
                    CatalogServices.Categories.LoadLevels(c.ID, depth + 1, tree)
                End If
                c = Nothing
            Next
            dt = Nothing
        End Sub

        '****************************************************************
        ' the catalog find function
        ' returns a simgle catalog object
        '****************************************************************
        Public Shared Function GetCategory(ByVal categoryID As Integer) As Category
            ' Copies every column of the category row. When no row exists, a blank Category is
            ' returned instead of Nothing. Numeric flags use the 1 / not-1 rule.
            Dim newCategory As New Category
            Dim dt As DataTable
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            dt = PF.Category_Load(categoryID)
            PF.Dispose()
            PF = Nothing
            If (dt IsNot Nothing) AndAlso (dt.Rows.Count > 0) Then
                newCategory.ID = CType(dt.Rows(0).Item("id"), Integer)
                newCategory.Name = CType(dt.Rows(0).Item("name"), String)
                newCategory.Description = CType(dt.Rows(0).Item("description"), String)
                newCategory.ParentID = CType(dt.Rows(0).Item("ParentID"), Integer)
                newCategory.SortOrder = CType(dt.Rows(0).Item("SortOrder"), Integer)

                newCategory.GridColumns = CType(dt.Rows(0).Item("GridColumns"), Integer)
                newCategory.GridRows = CType(dt.Rows(0).Item("GridRows"), Integer)
                newCategory.MetaKeywords = CType(dt.Rows(0).Item("MetaKeywords"), String)
                newCategory.MetaDescription = CType(dt.Rows(0).Item("MetaDescription"), String)
                newCategory.ImageURL = CType(dt.Rows(0).Item("ImageURL"), String)
                newCategory.DisplayType = CType(dt.Rows(0).Item("DisplayType"), CategoryDisplayType)
                newCategory.SourceType = CType(dt.Rows(0).Item("SourceType"), CategorySourceType)
                newCategory.DisplaySortOrder = CType(dt.Rows(0).Item("DisplaySortOrder"), CategorySortOrder)
                newCategory.ListSize = CType(dt.Rows(0).Item("ListSize"), Integer)
                newCategory.DetailListSize = CType(dt.Rows(0).Item("DetailListSize"), Integer)
                newCategory.MetaTitle = CType(dt.Rows(0).Item("MetaTitle"), String)

                newCategory.PriceRangeLow = CType(dt.Rows(0).Item("PriceRangeLow"), Decimal)
                newCategory.PriceRangeHigh = CType(dt.Rows(0).Item("PriceRangeHigh"), Decimal)
                newCategory.ManufacturerID = CType(dt.Rows(0).Item("ManufacturerID"), Integer)
                newCategory.VendorID = CType(dt.Rows(0).Item("VendorID"), Integer)
                newCategory.TypeID = CType(dt.Rows(0).Item("TypeID"), Integer)

                If dt.Rows(0).Item("ShowDescription") = 1 Then
                    newCategory.ShowDescription = True
                Else
                    newCategory.ShowDescription = False
                End If

                newCategory.BannerImageURL = CType(dt.Rows(0).Item("BannerImageURL"), String)
                If dt.Rows(0).Item("ShowTitle") = 1 Then
                    newCategory.ShowTitle = True
                Else
                    newCategory.ShowTitle = False
                End If
                newCategory.LatestProductCount = CType(dt.Rows(0).Item("LatestProductCount"), Integer)
                If dt.Rows(0).Item("CustomPageOn") = 1 Then
                    newCategory.CustomPageOn = True
                Else
                    newCategory.CustomPageOn = False
                End If
                newCategory.CustomPageURL = CType(dt.Rows(0).Item("CustomPageURL"), String)
                ' The column is named CustomPageNewWindow, while the property is
                ' CustomPageOpenInNewWindow.
                If dt.Rows(0).Item("CustomPageNewWindow") = 1 Then
                    newCategory.CustomPageOpenInNewWindow = True
                Else
                    newCategory.CustomPageOpenInNewWindow = False
                End If
                newCategory.MenuOffImageURL = CType(dt.Rows(0).Item("MenuOffImageURL"), String)
                newCategory.MenuOnImageURL = CType(dt.Rows(0).Item("MenuOnImageURL"), String)
                newCategory.FeaturedProductID = CType(dt.Rows(0).Item("FeaturedProductID"), String)
                If dt.Rows(0).Item("ShowInTopMenu") = 1 Then
                    newCategory.ShowInTopMenu = True
                Else
                    newCategory.ShowInTopMenu = False
                End If
                If dt.Rows(0).Item("Hidden") = 1 Then
                    newCategory.Hidden = True
                Else
                    newCategory.Hidden = False
                End If
            End If
            Return newCategory
        End Function


        '****************************************************************
        ' saves the changes of the catalog object
        '****************************************************************
        Public Shared Function UpdateCategory(ByRef c As Category) As Boolean
            ' Writes c.SortOrder exactly as given, unlike SaveCategory, which calculates it. The
            ' Move methods rely on this to store the swapped positions.
            Dim success As Boolean = False
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            success = PF.Category_Update(c.ID, _
                               c.Name, _
                               c.Description, _
                               CStr(c.ParentID), _
                               c.SortOrder, _
                               c.GridColumns, _
                               c.GridRows, _
                               c.MetaKeywords, _
                               c.MetaDescription, _
                               c.ImageURL, _
                               c.DisplayType, _
                               c.SourceType, _
                               c.DisplaySortOrder, _
                               c.ListSize, _
                               c.DetailListSize, _
                               c.MetaTitle, _
                               c.PriceRangeLow, _
                               c.PriceRangeHigh, _
                               c.ManufacturerID, _
                               c.VendorID, _
                               c.TypeID, _
                               c.ShowTitle, _
                               c.ShowDescription, _
                               c.BannerImageURL, _
                               c.LatestProductCount, _
                               c.CustomPageOn, _
                               c.CustomPageURL, _
                               c.CustomPageOpenInNewWindow, _
                               c.MenuOffImageURL, _
                               c.MenuOnImageURL, _
                               c.FeaturedProductID, _
                               c.ShowInTopMenu, _
                               c.Hidden)
            PF.Dispose()
            PF = Nothing
            Return success
        End Function

        '****************************************************************
        ' deletes the category with the given primary key
        '****************************************************************
        Public Shared Function DeleteCategory(ByVal categoryID As Integer) As Boolean
            ' Deletes one category through Category_Delete. What happens to its children or
            ' product links is decided by the data layer.
            Dim success As Boolean = False
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            success = PF.Category_Delete(categoryID)
            PF.Dispose()
            PF = Nothing
            Return success
        End Function

        ''' <summary>
        ''' Calls Category_DeleteAll, with no parameters, to remove the site's categories.
        ''' </summary>
        Public Shared Function DeleteAllCategoriesFromSite() As Boolean
            Dim success As Boolean = False
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            success = PF.Category_DeleteAll()
            PF.Dispose()
            PF = Nothing
            Return success
        End Function

        '****************************************************************
        ' deletes the category
        '****************************************************************
        Public Shared Function DeleteCategory(ByVal c As Category) As Boolean
            ' Forwards only the key of the given Category.
            Return DeleteCategory(c.ID)
        End Function


        '****************************************************************
        ' changes the display order of the category by swapping it
        ' with the sort order of the category above
        '
        ' relies on the following helper functions
        '   CatalogServices.Categories.UpdateCategory(Catalog.Category) 
        '
        '****************************************************************
        Public Shared Function MoveCategoryUp(ByVal categoryID As Integer) As Boolean
            ' Loads the category and passes it to the overload below, which does the swap.
            Dim success As Boolean = False
            Dim c As Category
            c = CatalogServices.Categories.GetCategory(categoryID)
            If c IsNot Nothing Then
                success = CatalogServices.Categories.MoveCategoryUp(c)
            End If
            c = Nothing
            Return success
        End Function

        '****************************************************************
        ' changes the display order of the category by swapping it
        ' with the sort order of the category above
        '
        ' relies on the following helper functions
        '   CatalogServices.Categories.UpdateCategory(Catalog.Category) 
        '
        '****************************************************************
        Public Shared Function MoveCategoryUp(ByRef c As Category) As Boolean
            ' make sure there is something to sort
            Dim success As Boolean = False
            ' Finds the sibling directly above c and exchanges SortOrder values with it. The
            ' sibling is written first, and c is written only if that update succeeds. For
            ' example, siblings at 1, 2, 3: moving the third up gives the second 3 and the third
            ' 2.
            Dim dt As New DataTable
            dt = CatalogServices.Categories.ListChildCategories(c.ParentID)
            If dt IsNot Nothing Then
                ' The category's own position comes from the object passed in, not from the table,
                ' so c must carry its current SortOrder.
                Dim cSortOrder As Integer = c.SortOrder

                ' loop through until the current Record is found
                Dim prevID As Integer = 0
                Dim prevSortOrder As Integer = 0

                Dim foundTarget As Boolean = False
                Dim dr As DataRow
                Dim idx As Integer
                For idx = 0 To dt.Rows.Count - 1
                    dr = dt.Rows(idx)
                    If dr.Item("id") = c.ID Then
                        foundTarget = True
                    Else
                        If foundTarget = False Then
                            ' this only happens once since the target is always found in the list
                            ' and this prevents it from looping twice
                            prevSortOrder = CInt(dr.Item("SortOrder"))
                            prevID = CInt(dr.Item("ID"))
                        End If
                    End If
                Next

                ' A list with a single row cannot be reordered, so False is returned.
                If (foundTarget = True) AndAlso (dt.Rows.Count > 1) Then
                    Dim prevCategory As Category
                    prevCategory = CatalogServices.Categories.GetCategory(prevID)
                    If prevCategory IsNot Nothing Then
                        prevCategory.SortOrder = cSortOrder
                        If CatalogServices.Categories.UpdateCategory(prevCategory) Then
                            c.SortOrder = prevSortOrder
                            success = CatalogServices.Categories.UpdateCategory(c)
                        End If

                    End If
                    prevCategory = Nothing
                End If

            End If
            Return success
        End Function

        '****************************************************************
        ' changes the display order of the category by appling the 
        ' display order of the element below
        '
        ' relies on the following helper functions
        '   CatalogServices.Categories.UpdateCategory(Catalog.Category) 
        '
        '****************************************************************
        Public Shared Function MoveCategoryDown(ByVal categoryID As Integer) As Boolean
            ' Loads the category and passes it to the overload below, which does the swap.
            Dim success As Boolean = False
            Dim c As Category
            c = CatalogServices.Categories.GetCategory(categoryID)
            If c IsNot Nothing Then
                success = CatalogServices.Categories.MoveCategoryDown(c)
            End If
            c = Nothing
            Return success
        End Function
        '****************************************************************
        ' changes the display order of the category by appling the 
        ' display order of the element below
        '
        ' relies on the following helper functions
        '   CatalogServices.Categories.UpdateCategory(Catalog.Category) 
        '
        '****************************************************************
        Public Shared Function MoveCategoryDown(ByRef c As Category) As Boolean

            ' make sure there is something to sort
            Dim success As Boolean = False
            ' Finds the sibling directly below c and exchanges SortOrder values with it, in the
            ' same order of writes as MoveCategoryUp.
            Dim dt As New DataTable
            dt = CatalogServices.Categories.ListChildCategories(c.ParentID)
            If dt IsNot Nothing Then
                Dim cSortOrder As Integer = c.SortOrder

                ' loop through until the current Record is found
                Dim nextID As Integer = 0
                Dim nextSortOrder As Integer = 0

                Dim search As Boolean = False
                Dim foundNext As Boolean = False

                Dim dr As DataRow
                Dim idx As Integer
                For idx = 0 To dt.Rows.Count - 1
                    dr = dt.Rows(idx)
                    ' search is set when c's row is seen, so the next pass captures the following
                    ' sibling. foundNext is only set if such a sibling exists.
                    If search = True Then
                        nextID = CType(dr.Item("id"), Integer)
                        nextSortOrder = CType(dr.Item("SortOrder"), Integer)
                        search = False
                        foundNext = True
                    End If
                    If dr.Item("id") = c.ID Then
                        search = True
                    End If

                Next

                If foundNext = True Then
                    Dim nextCategory As Category
                    nextCategory = CatalogServices.Categories.GetCategory(nextID)
                    If nextCategory IsNot Nothing Then
                        nextCategory.SortOrder = cSortOrder
                        If CatalogServices.Categories.UpdateCategory(nextCategory) Then
                            c.SortOrder = nextSortOrder
                            success = UpdateCategory(c)
                        End If
                    End If

                    nextCategory = Nothing
                End If

            End If
            Return success
        End Function

        '************************************************************************
        ' this returns the number of products that fit the current conditions
        '
        ' calls   CatalogServices.Categories.GetProducts(ByVal categoryID as Interger)
        '************************************************************************
        Public Shared Function GetItemCount(ByVal categoryID As Integer) As Integer
            ' Counts the products that the category currently shows, using its source type and no
            ' paging. Returns -1 when the product query gives no table.
            Dim count As Integer = -1
            Dim dt As DataTable
            dt = CatalogServices.Categories.GetProducts(categoryID)
            If dt IsNot Nothing Then
                count = dt.Rows.Count
            End If
            dt = Nothing
            Return count
        End Function

        ''' <summary>
        ''' Forwards the category's key.
        ''' </summary>
        Public Shared Function GetItemCount(ByVal c As Category) As Integer
            Return CatalogServices.Categories.GetItemCount(c.ID)
        End Function

        ''' <summary>
        ''' Page 0 means no trimming. The total-count output is not needed here, and the default
        ''' sort order is used.
        ''' </summary>
        Public Shared Function GetProducts(ByRef c As Category) As DataTable
            Return CatalogServices.Categories.GetProducts(c, 0, Nothing, CategorySortOrder.DefaultSortOrder)
        End Function

        '************************************************************************
        ' gets products currently assigned to the category
        '************************************************************************
        Public Shared Function GetProducts(ByVal categoryID As Integer) As DataTable
            ' Loads the category so that its source type and filter settings decide which products
            ' are returned.
            Dim c As Category
            c = CatalogServices.Categories.GetCategory(categoryID)
            If c IsNot Nothing Then
                Return CatalogServices.Categories.GetProducts(c)
            End If
            Return Nothing
        End Function

        '************************************************************************
        '
        ' returns the datatable and if pageNumber is > 0 then
        ' the table is trimmed according to the category display settings 
        '************************************************************************
        Public Shared Function GetProducts(ByRef c As Category, ByVal pageNumber As Integer, ByRef outTotalItems As Integer, ByVal sortType As CategorySortOrder) As DataTable
            ' Chooses the product query from c.SourceType: a manual category uses its own product
            ' links, while the other types filter by price range, manufacturer, vendor, product
            ' type or latest products. A source type not listed leaves dt as Nothing.
            Dim dt As DataTable

            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Select Case c.SourceType
                Case CategorySourceType.Manual
                    dt = PF.Category_GetProducts(c.ID, sortType)
                Case CategorySourceType.PriceRange
                    dt = PF.Product_SelectByPriceRange(c.PriceRangeLow, c.PriceRangeHigh, sortType)
                Case CategorySourceType.ByManufacturer
                    dt = PF.Product_SelectByManufacturer(c.ManufacturerID, sortType)
                Case CategorySourceType.ByVendor
                    dt = PF.Product_SelectByVendor(c.VendorID, sortType)
                Case CategorySourceType.ByType
                    dt = PF.Product_SelectByType(c.TypeID, sortType)
                Case CategorySourceType.ByLatestProducts
                    dt = PF.Product_SelectLatestProducts(c.LatestProductCount, sortType)
            End Select
            PF.Dispose()
            PF = Nothing
            If dt IsNot Nothing Then
                ' record the total items from the query before trimming the table for display
                outTotalItems = dt.Rows.Count
            End If
            ' Page numbers start at 1. The page size depends on the display type, for example a 3
            ' by 4 grid shows 12 products per page.
            If pageNumber > 0 Then
                ' trim the table down to show only the products needed for the page
                Select Case c.DisplayType
                    Case CategoryDisplayType.Grid
                        dt = CatalogServices.Categories.TrimDataTable(dt, (c.GridColumns * c.GridRows), pageNumber)
                    Case CategoryDisplayType.List
                        dt = CatalogServices.Categories.TrimDataTable(dt, c.ListSize, pageNumber)
                    Case CategoryDisplayType.DetailList
                        dt = CatalogServices.Categories.TrimDataTable(dt, c.DetailListSize, pageNumber)
                End Select
            End If
            Return dt
        End Function

        '************************************************************************
        ' gets products currently assigned to the category, ignoring inventory
        '************************************************************************
        Public Shared Function GetProductsIgnoreInventory(ByRef c As Category) As DataTable
            ' Forwards the category's key.
            Return GetProductsIgnoreInventory(c.ID)
        End Function

        '************************************************************************
        ' gets products currently assigned to the category
        '************************************************************************
        Public Shared Function GetProductsIgnoreInventory(ByVal categoryID As Integer) As DataTable
            ' Uses Category_GetProducts_IgnoreInventory, the variant that ignores inventory, and
            ' applies no paging.
            Dim dt As DataTable

            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            dt = PF.Category_GetProducts_IgnoreInventory(categoryID)
            PF.Dispose()
            PF = Nothing
            Return dt
        End Function

        '************************************************************************
        ' gets a list of products in the system
        ' excluding those already mapped to the category
        '************************************************************************
        Public Shared Function GetProductsNotManuallySelected(ByRef c As Category) As DataTable
            ' Forwards the category's key.
            Return GetProductsNotManuallySelected(c.ID)
        End Function

        '************************************************************************
        ' gets a list of products in the system
        ' excluding those already mapped to the category
        '************************************************************************
        Public Shared Function GetProductsNotManuallySelected(ByVal categoryID As Integer) As DataTable
            ' Returns the products not manually linked to the category, through
            ' Category_GetNOTProducts.
            Dim dt As DataTable

            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            dt = PF.Category_GetNOTProducts(categoryID)
            PF.Dispose()
            PF = Nothing
            Return dt
        End Function

        ''' <summary>
        ''' Keeps only the rows of one page, changing the table passed in and returning it. For 12
        ''' per page, page 2 keeps row indexes 12 to 23. With 30 rows, page 3 keeps 24 to 29.
        ''' </summary>
        Private Shared Function TrimDataTable(ByVal sourceTable As DataTable, ByVal productsPerPage As Integer, ByVal pageNumber As Integer) As DataTable
            Dim dt As DataTable = sourceTable
            Dim low As Integer = productsPerPage * (pageNumber - 1)
            Dim idx As Integer = 0
            Dim high As Integer = (low + productsPerPage) - 1
            ' iterate the datatable and delete the datarows outside the range needed
            Dim i As Integer
            For i = 0 To dt.Rows.Count - 1
                ' Delete only marks a row that is in the Unchanged state and does not remove it,
                ' so indexing by position keeps working during the loop. That depends on the
                ' loaded rows being in that state.
                If (i < low) Or (i > high) Then
                    dt.Rows(i).Delete()
                End If
            Next

            ' AcceptChanges removes the rows marked as deleted, leaving only the page's rows in
            ' their original order.
            dt.AcceptChanges()
            Return dt
        End Function

        '****************************************************************
        ' functions to map a product to a category
        ' part of a cross match table
        ' relies on   Category_AddProduct
        '****************************************************************
        Public Shared Function AddProductToCategory(ByVal categoryID As Integer, ByVal productID As String) As Boolean
            ' Links a product to a category; the integer key is converted to a string for
            ' Category_AddProduct.
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim success As Boolean = False
            success = PF.Category_AddProduct(CType(categoryID, String), productID)
            PF.Dispose()
            PF = Nothing
            Return success
        End Function

        '****************************************************************
        ' functions to unmap a product to a category
        ' part of a cross match table
        ' relies on   Category_DelProduct
        '****************************************************************
        Public Shared Function RemoveProductFromCategory(ByVal categoryID As Integer, ByVal productID As String) As Boolean
            ' Removes the link between one product and one category; the category key is converted
            ' to a string as in AddProductToCategory.
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim success As Boolean = False
            success = PF.Category_DelProduct(CType(categoryID, String), productID)
            PF.Dispose()
            PF = Nothing
            Return success
        End Function

        ''' <summary>
        ''' Passes the old parent, new parent and starting category to Category_UpdateParentID,
        ''' which does the re-parenting.
        ''' </summary>
        Public Shared Function ChangeParentIDs(ByVal oldParentID As Integer, ByVal newParentID As Integer, ByVal startingCategoryID As Integer) As Boolean
            Dim success As Boolean = False
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            success = PF.Category_UpdateParentID(oldParentID, newParentID, startingCategoryID)
            PF.Dispose()
            PF = Nothing

            Return success
        End Function
    End Class
    ''' <summary>
    ''' Shared functions for downloadable product files, their records and the download keys that
    ''' grant access to them.
    ''' </summary>
    Public NotInheritable Class Files

        ''' <summary>
        ''' Private constructor so that Files is used only through its Shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns the product's file records. CopyFilesToProduct reads FileName, AvailableMinutes,
        ''' MaxDownloads and Title from them.
        ''' </summary>
        Public Shared Function GetDownloadsForProduct(ByVal productID As String) As DataTable
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim resp As New DataTable("Results")
            resp = PF.Files_GetDownloadsForProduct(productID)
            PF.Dispose()
            PF = Nothing
            Return resp
        End Function

        Public Shared Function AddNewFileDownload(ByVal productID As String, ByVal availableminutes As Integer, ByVal maxdownloads As Integer, ByVal filename As String, ByVal title As String) As Boolean
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            ' Each call gets a fresh GUID string as the file key, so registering the same file
            ' twice creates two separate records.
            Dim fileID As String = System.Guid.NewGuid.ToString
            Dim success As Boolean = False
            success = PF.Files_AddNewFileDownload(productID, fileID, availableminutes, maxdownloads, filename, title)
            PF.Dispose()
            PF = Nothing
            Return success
        End Function

        ''' <summary>
        ''' Deletes the file on disk and then its record. The stored file name has to be read before
        ''' the record is deleted, because the path on disk is built from it.
        ''' </summary>
        Public Shared Function DeleteFileDownload(ByVal fileID As String, ByVal productID As String) As Boolean
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim filename As String = ""
            Dim configFilePath As String
            Dim success As Boolean = True
            ' Delete the file records
            filename = PF.Files_GetFileName(fileID)
            Dim filePath As String = HttpContext.Current.Request.PhysicalApplicationPath
            ' Same naming rule used when files are copied: productID, an underscore, the file name
            ' and ".config", inside the files folder of the application root.
            configFilePath = filePath & "\files\" & productID & "_" & filename & ".config"
            ' A missing file on disk is not an error; the record is still deleted, and its result
            ' becomes the return value.
            If System.IO.File.Exists(configFilePath) Then
                System.IO.File.Delete(configFilePath)
            End If
            success = PF.Files_DeleteFile(fileID)
            PF.Dispose()
            PF = Nothing
            Return success
        End Function

        ''' <summary>
        ''' Returns the stored file name for the file key, as Files_GetFileName gives it.
        ''' </summary>
        Public Shared Function GetFileName(ByVal fileID As String) As String
            Dim fileName As String = ""
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            fileName = PF.Files_GetFileName(fileID)
            PF.Dispose()
            PF = Nothing
            Return fileName
        End Function
        Public Shared Function CreateDownloadKey(ByVal downloadKey As String, ByVal fileID As String) As Boolean
            Dim success As Boolean = False
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            ' Passes 0 and the current local time as the last two arguments when the key is
            ' created.
            success = PF.Files_CreateDownloadKey(downloadKey, fileID, 0, Now)
            PF.Dispose()
            PF = Nothing
            Return success
        End Function

        ''' <summary>
        ''' Returns the file rows that belong to one download key.
        ''' </summary>
        Public Shared Function GetFilesForDownloadKey(ByVal downloadKey As String) As DataTable

            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim resp As New DataTable("Results")

            resp = PF.Files_GetDownloadsForDownloadKey(downloadKey)
            PF.Dispose()
            PF = Nothing
            Return resp
        End Function

        Public Shared Function RecordDownload(ByVal downloadKey As String, ByVal fileID As String) As Boolean
            Dim PF As New DataFunctions(WebAppSettings.ConnectionString)
            Dim success As Boolean = False
            ' Records a download of one file under one download key through Files_RecordDownload.
            success = PF.Files_RecordDownload(downloadKey, fileID)
            PF.Dispose()
            PF = Nothing
            Return success
        End Function
    End Class

End Class
