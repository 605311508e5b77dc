' Wraps one shipping method record through DataFunctions. Load fills the fields from the first row
' found for an ID, Save inserts the fields as a new record and adopts its ID, and Update writes
' them back under the current ID. Most region, country and level methods pass that current ID to
' the data layer, so they refer to a real record only after Load or Save has replaced the initial
' -1.
Imports System
Imports TorriTra.IXNOTRO.DataLayer

Namespace Shipping
    <System.Serializable(), System.Xml.Serialization.XmlType(Namespace:="http://www.torritra.com/ixnotro2004/schemas/2004/05/17/Shipping/ShipMethod")> _
      Public Class ShipMethod

#Region " Private Variable Storage "
        Private _data As DataFunctions

        ''' <summary>
        ''' -1 marks an instance not yet loaded or saved.
        ''' </summary>
        Private _ID As Integer = -1
        Private _Name As String = ""
        Private _Type As Integer = -1
        Private _Adjustment As Decimal = 0
        Private _AdjustmentType As ShippingMethodAdjustmentType = ShippingMethodAdjustmentType.DollarAmount

#End Region

#Region " Public Properties "
        Public ReadOnly Property ID() As Integer
            Get
                Return _ID
            End Get
        End Property

        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(ByVal Value As String)
                _Name = Value
            End Set
        End Property

        ''' <summary>
        ''' The value is stored as an Integer and converted implicitly to and from
        ''' ShippingMethodType2.
        ''' </summary>
        Public Property Type() As ShippingMethodType2
            Get
                Return _Type
            End Get
            Set(ByVal Value As ShippingMethodType2)
                _Type = Value
            End Set
        End Property

        Public Property Adjustment() As Decimal
            Get
                Return _Adjustment
            End Get
            Set(ByVal Value As Decimal)
                _Adjustment = Value
            End Set
        End Property

        Public Property AdjustmentType() As ShippingMethodAdjustmentType
            Get
                Return _AdjustmentType
            End Get
            Set(ByVal Value As ShippingMethodAdjustmentType)
                _AdjustmentType = Value
            End Set
        End Property

#End Region

#Region " Constructors "
        Public Sub New()
            ' Each instance creates its own data object on the configured connection string.
            _data = New DataFunctions(WebAppSettings.ConnectionString)
        End Sub

#End Region

#Region " Public Methods "
        ''' <summary>
        ''' Returns False and leaves every field as it was when the data layer returns Nothing or an
        ''' empty table; only the first row is read.
        ''' </summary>
        Public Function Load(ByVal shipMethodID As Integer) As Boolean
            Dim success As Boolean = False
            Dim tmp As DataTable = _data.ShipMethod_Load(shipMethodID)
            If Not tmp Is Nothing Then
                If tmp.Rows.Count > 0 Then
                    Dim dr As DataRow = tmp.Rows(0)

                    ' These assignments convert implicitly, so a DBNull in any of these columns
                    ' throws instead of loading.
                    _ID = dr.Item("id")
                    _Name = dr.Item("name")
                    _Type = dr.Item("type")
                    _Adjustment = dr.Item("adjustment")
                    _AdjustmentType = CType(dr.Item("adjustmenttype"), ShippingMethodAdjustmentType)

                    dr = Nothing
                    success = True
                End If
            End If

            Return success
        End Function

        Public Function Update() As Boolean
            ' The current ID is the key, so Load or Save must have run for this to target an
            ' existing record.
            Return _data.ShipMethod_Update(_ID, _Name, _Type, _Adjustment, _AdjustmentType)

        End Function

        ''' <summary>
        ''' Inserts regardless of the current ID; a returned ID below 1 throws ArgumentException and
        ''' leaves _ID unchanged.
        ''' </summary>
        Public Function Save() As Integer
            Dim saveID As Integer = -1
            saveID = _data.ShipMethod_Save(_Name, _Type, _Adjustment, _AdjustmentType)
            If saveID < 1 Then
                Throw New ArgumentException("Couldn't Save New Ship Method!")
            Else
                ' A returned 42, for example, makes later restriction and level calls act on
                ' record 42.
                _ID = saveID.ToString
            End If

            Return saveID
        End Function

        Public Function GetRegions() As DataTable
            Return _data.ShipMethod_GetRegions(_ID)
        End Function

        Public Function GetNOTRegions() As DataTable
            Return _data.ShipMethod_GetNOTRegions(_ID)
        End Function

        Public Function GetCountries() As DataTable
            Return _data.ShipMethod_GetCountries(_ID)
        End Function

        Public Function GetNOTCountries() As DataTable
            Return _data.ShipMethod_GetNOTCountries(_ID)
        End Function

        Public Function AddRegionRestriction(ByVal regionID As String) As Boolean
            ' Restriction calls pair the current method ID with the given region or country ID
            ' string.
            Return _data.ShipMethod_AddRegionRestriction(_ID, regionID)
        End Function

        Public Function DelRegionRestriction(ByVal regionID As String) As Boolean
            Return _data.ShipMethod_DeleteRegionRestriction(_ID, regionID)
        End Function

        Public Function AddCountryRestriction(ByVal countryID As String) As Boolean
            Return _data.ShipMethod_AddCountryRestriction(_ID, countryID)
        End Function

        Public Function DelCountryRestriction(ByVal countryID As String) As Boolean
            Return _data.ShipMethod_DeleteCountryRestriction(_ID, countryID)
        End Function

        Public Function DeleteMethod(ByVal delID As String) As Boolean
            ' Deletes the record named by delID, not the current one; CInt throws on a non-numeric
            ' string.
            Return _data.ShipMethod_Delete(CInt(delID))
        End Function

        Public Function GetLevels() As DataTable
            Return _data.ShipTable_GetLevels(_ID)
        End Function

        Public Function DeleteLevel(ByVal levelID As Integer) As Boolean
            ' Level updates and deletes act on the level ID alone, independent of this instance's
            ' ID.
            Return _data.ShipTable_DeleteLevel(levelID)
        End Function

        Public Function UpdateLevel(ByVal levelID As Integer, ByVal total As Double, ByVal charge As Decimal) As Boolean
            Return _data.ShipTable_UpdateLevel(levelID, total, charge)
        End Function

        Public Function CreateNewLevel(ByVal total As Double, ByVal charge As Decimal) As Boolean
            ' New levels attach to the current method ID.
            Return _data.ShipTable_CreateNewLevel(_ID, total, charge)
        End Function

#End Region


    End Class

End Namespace
