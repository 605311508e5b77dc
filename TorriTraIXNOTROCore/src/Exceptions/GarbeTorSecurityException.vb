' Exception type for security failures, built on the Exception Management Application Block's base
' exception; every constructor forwards to the base.
Option Strict On
Option Explicit On 


Namespace Exceptions

    <Serializable()> Public Class GarbeTorSecurityException
        Inherits Microsoft.ApplicationBlocks.ExceptionManagement.BaseApplicationException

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
        ''' Deserialization constructor, used when a serialized exception is rebuilt.
        ''' </summary>
        Public Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub
    End Class

End Namespace
