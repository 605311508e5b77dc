' Serializable application exception with no state of its own; each of the four constructors
' passes its message, inner exception or serialization data straight to BaseApplicationException.
Imports System
Imports Microsoft.ApplicationBlocks.ExceptionManagement


Namespace Exceptions

	<Serializable()> Public Class GarbeTorSaveException
		Inherits BaseApplicationException

		Public Sub New()
			MyBase.New()
		End Sub

		Public Sub New(ByVal message As String)
			MyBase.New(message)
		End Sub

		Public Sub New(ByVal message As String, ByVal inner As Exception)
			MyBase.New(message, inner)
		End Sub

		Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
			MyBase.New(info, context)
		End Sub

	End Class
End Namespace
