' Defines a serializable application exception derived from BaseApplicationException; each
' constructor passes its arguments unchanged to the base class.
Imports System
Imports System.Runtime.Serialization
Imports Microsoft.ApplicationBlocks.ExceptionManagement

Namespace Exceptions

    <Serializable()> _
    Public Class GarbeTorCreateObjectException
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
        ''' <summary>
        ''' This deserialization constructor lets the exception be rebuilt when it crosses a
        ''' serialization boundary.
        ''' </summary>
        Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub
    End Class
End Namespace
