Namespace Catalog
	''' <summary>
	''' Serializable object for XML / SOAP.
	''' </summary>
	<Serializable(), System.Xml.Serialization.XmlType(Namespace:="http://www.storefront.example/commerce2004/schemas/2004/05/17/Catalog/ProductFile")> _
	Public Class ProductFile

		''' <summary>
		''' FileID and ProductID start as empty strings, not Nothing, so a new instance returns
		''' empty text from their getters until a value is assigned.
		''' </summary>
		Private _FileID As String = ""
		Private _ProductID As String = ""

		''' <summary>
		''' AvailableMinutes and MaxDownloads default to zero, and their setters store any Integer
		''' as given, negatives included, with no range check in this class.
		''' </summary>
		Private _AvailableMinutes As Integer = 0
		Private _MaxDownloads As Integer = 0
		''' <summary>
		''' FileName and Title also default to empty strings, so string callers never get Nothing
		''' from a fresh instance.
		''' </summary>
		Private _FileName As String = ""
		Private _Title As String = ""



		''' <summary>
		''' Each property is a plain get/set over its backing field, which is what lets XML
		''' serialization read and write every value through the public members.
		''' </summary>
		Public Property FileID() As String
			Get
				Return _FileID
			End Get
			Set(ByVal Value As String)
				_FileID = Value
			End Set
		End Property

		Public Property ProductID() As String
			Get
				Return _ProductID
			End Get
			Set(ByVal Value As String)
				_ProductID = Value
			End Set
		End Property


		Public Property AvailableMinutes() As Integer
			Get
				Return _AvailableMinutes
			End Get
			Set(ByVal Value As Integer)
				_AvailableMinutes = Value
			End Set
		End Property

		Public Property MaxDownloads() As Integer
			Get
				Return _MaxDownloads
			End Get
			Set(ByVal Value As Integer)
				_MaxDownloads = Value
			End Set
		End Property

		Public Property FileName() As String
			Get
				Return _FileName
			End Get
			Set(ByVal Value As String)
				_FileName = Value
			End Set
		End Property

		Public Property Title() As String
			Get
				Return _Title
			End Get
			Set(ByVal Value As String)
				_Title = Value
			End Set
		End Property

	End Class
End Namespace
