' Holds one region record and copies it to and from the database through a DataFunctions object
' that each constructor builds from the application connection string. Load fills the fields from
' the first matching row, Update writes them back under the existing ID, and Save inserts them and
' adopts the returned ID.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports TorriTra.IXNOTRO.DataLayer
Imports System.Xml.Serialization

Namespace Content
	<Serializable(), _
	XmlType([Namespace]:="http://www.torritra.com/ixnotro2004/schemas/2004/05/17/Content/Region")> _
	Public Class Region

		Private _data As DataFunctions
		Public Property ID() As String
			Get
				Return conRegionID
			End Get
			Set(ByVal Value As String)
				conRegionID = Value
			End Set
		End Property
		''' <summary>
		''' Stays "-1" until Load or Save sets it.
		''' </summary>
		Private conRegionID As String = (-1).ToString
		Public Property Name() As String
			Get
				Return conRegionName
			End Get
			Set(ByVal Value As String)
				conRegionName = Value
			End Set
		End Property
		Private conRegionName As String = ""
		Public Property Abbreviation() As String
			Get
				Return conRegionAbbreviation
			End Get
			Set(ByVal Value As String)
				conRegionAbbreviation = Value
			End Set
		End Property
		Private conRegionAbbreviation As String = ""
		Public Property CountryCode() As String
			Get
				Return conCountryCode
			End Get
			Set(ByVal Value As String)
				conCountryCode = Value
			End Set
		End Property
		Private conCountryCode As String = ""
		Public Sub New()
			_data = New DataFunctions(WebAppSettings.ConnectionString)
		End Sub
		Public Sub New(ByVal ID As String)
			_data = New DataFunctions(WebAppSettings.ConnectionString)
			' A missing row becomes an exception here, whereas calling Load directly just returns
			' False.
			If Not Load(ID) Then
				Throw New ArgumentException("Couldn't Load Region " & ID)
			End If
		End Sub
		Public Function Load(ByVal thisID As String) As Boolean
			Dim result As Boolean = False
			' CInt requires thisID to parse as an integer, so a non-numeric ID throws before the
			' query runs.
			Dim dt As DataTable = _data.Region_Load(CInt(thisID))
			' With no table or no rows the fields are left untouched and False is returned.
			If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
				Dim dr As DataRow = dt.Rows(0)
				Me.conRegionID = Convert.ToString(dr("id"))
				Me.conRegionName = CStr(dr("name"))
				Me.conRegionAbbreviation = CStr(dr("abbreviation"))
				Me.conCountryCode = CStr(dr("countryCode"))
				result = True
				dr = Nothing
			End If
			Return result
		End Function
		Public Function Update() As Boolean
			Return _data.Region_Update(CInt(Me.conRegionID), Me.conRegionName, Me.conRegionAbbreviation, Me.conCountryCode)
		End Function
		Public Function Save() As Boolean
			Dim result As Boolean = True
			Dim newID As Integer = -1
			newID = _data.Region_Save(Me.conRegionName, Me.conRegionAbbreviation, Me.conCountryCode)
			' An ID below 1 counts as a failed insert and throws instead of returning False.
			If newID < 1 Then
				Throw New ArgumentException("Couldn't Save New Custom Page!")
			End If
			result = True
			conRegionID = newID.ToString
			Return result
		End Function
	End Class

End Namespace
