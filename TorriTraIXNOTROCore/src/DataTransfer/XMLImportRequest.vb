' Serializable request for an XML import: xml holds the document text, and three flags, all off by
' default, ask for existing categories, product types or shared choices to be cleared.
Imports System
Imports System.Xml.Serialization

Namespace DataTransfer
	<Serializable(), XmlType(Namespace:="http://www.torritra.com/ixnotro2004/schemas/2004/05/17/DataTransfer/XMLImportRequest")> Public Class XMLImportRequest
		#Region "Constructors"

		Public Sub New()
		End Sub

		#End Region

		#Region "Public Properties"

		Public ClearOldCategories As Boolean = False
		Public ClearProductTypes As Boolean = False
		Public ClearSharedChoices As Boolean = False

		Public xml As String = ""


		#End Region

		#Region "Private Properties"

		#End Region

		#Region "Methods"

		#End Region

	End Class
End Namespace
