' Serializable application exception that also carries a CreateUserStatus. The status stays
' UserRejected unless a constructor is given one. Its constructors mirror the base ones, with
' extra overloads that take a status. GetObjectData writes the status under the key "Status" and
' the matching deserialization constructor reads it back, so the two must keep the same key.
Imports System
Imports Microsoft.ApplicationBlocks.ExceptionManagement


Namespace Membership
	<Serializable()> Public Class BVMembershipUserException
		Inherits BaseApplicationException

		''' <summary>
		''' UserRejected is the value that stays when a constructor takes no status.
		''' </summary>
		Private _status As CreateUserStatus = CreateUserStatus.UserRejected
		Public Property Status() As CreateUserStatus
			Get
				Return _status
			End Get
			Set(ByVal Value As CreateUserStatus)
				_status = Value
			End Set
		End Property

		Public Sub New()
			MyBase.New()
		End Sub

		Public Sub New(ByVal message As String)
			MyBase.New(message)
		End Sub

		Public Sub New(ByVal message As String, ByVal userstatus As CreateUserStatus)
			MyBase.New(message)
			_status = userstatus
		End Sub

		Public Sub New(ByVal message As String, ByVal inner As Exception)
			MyBase.New(message, inner)
		End Sub

		Public Sub New(ByVal message As String, ByVal inner As Exception, ByVal userstatus As CreateUserStatus)
			MyBase.New(message, inner)
			_status = userstatus
		End Sub

		Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
			MyBase.New(info, context)
			' SerializationInfo.GetValue throws if the stream has no "Status" entry, for example
			' data not written by GetObjectData below.
			_status = CType(info.GetValue("Status", GetType(CreateUserStatus)), CreateUserStatus)
		End Sub

		''' <summary>
		''' Ignores any Status stored in info and uses the supplied status instead.
		''' </summary>
		Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext, ByVal userstatus As CreateUserStatus)
			MyBase.New(info, context)
			_status = userstatus
		End Sub

		Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
			MyBase.GetObjectData(info, context)
			info.AddValue("Status", _status, GetType(CreateUserStatus))
		End Sub

	End Class

End Namespace
