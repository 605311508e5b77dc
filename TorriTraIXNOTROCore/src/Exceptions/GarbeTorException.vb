' Defines an application exception type that adds no members of its own. Each of its constructors
' passes its arguments straight to the exception-management base class.
Imports System.Runtime.Serialization

Namespace Exceptions

    <Serializable()> _
    Public Class GarbeTorException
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
        ''' The runtime calls this constructor when it rebuilds the exception from serialized data.
        ''' </summary>
        Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub

    End Class

End Namespace
