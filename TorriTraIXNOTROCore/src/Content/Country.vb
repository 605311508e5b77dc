' Describes one country entry with a code, a display name, an active flag and a two-letter ISO
' value, serializable to XML under a fixed namespace; the properties are plain pass-throughs to
' their fields.
Namespace Content

	<Serializable(), Xml.Serialization.XmlType(Namespace:="http://www.torritra.example/ixnotro2004/schemas/2004/05/17/Content/Country")> Public Class Country
		Private _Code As String = ""
		Private _DisplayName As String = ""
		Private _active As Boolean = False
		''' <summary>
		''' Unlike Code and DisplayName, which start empty, ISO2 starts as "ZZ" until a value is
		''' assigned.
		''' </summary>
		Private _ISO2 As String = "ZZ"

		Public Property Code() As String
			Get
				Return _Code
			End Get
			Set(ByVal Value As String)
				_Code = Value
			End Set
		End Property
		Public Property DisplayName() As String
			Get
				Return _DisplayName
			End Get
			Set(ByVal Value As String)
				_DisplayName = Value
			End Set
		End Property
		Public Property Active() As Boolean
			Get
				Return _active
			End Get
			Set(ByVal Value As Boolean)
				_active = Value
			End Set
		End Property
		Public Property ISO2() As String
			Get
				Return _ISO2
			End Get
			Set(ByVal Value As String)
				_ISO2 = Value
			End Set
		End Property
	End Class

End Namespace
