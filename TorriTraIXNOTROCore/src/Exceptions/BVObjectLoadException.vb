' Exception type that adds nothing of its own; each constructor hands its arguments straight to
' BaseApplicationException.
Imports System
Imports System.Runtime.Serialization
Imports Microsoft.ApplicationBlocks.ExceptionManagement

Namespace Exceptions
	
	<Serializable()> _
	Public Class BVObjectLoadException
		Inherits BaseApplicationException
		' Constructors
		Public Sub New()
			MyBase.New()
		End Sub
		Public Sub New(ByVal message As String)
			MyBase.New(message)
		End Sub
		Public Sub New(ByVal message As String, ByVal inner As Exception)
			MyBase.New(message, inner)
		End Sub
		''' <summary>
		''' Serialization constructor, used when a serialized instance is rebuilt.
		''' </summary>
		Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
			MyBase.New(info, context)
		End Sub
	End Class
	
End Namespace
