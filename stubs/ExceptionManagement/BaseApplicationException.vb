' Replacement for the Exception Management Application Block (an outside library that no
' package registry serves), holding only what the store library calls: the base class of its
' exceptions and the publisher interface it implements.

''' <summary>
''' Base of an application's own exceptions: an ApplicationException that can be serialized,
''' with the four usual constructors.
''' </summary>
<Serializable()> _
Public Class BaseApplicationException
    Inherits ApplicationException

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal inner As Exception)
        MyBase.New(message, inner)
    End Sub

    ''' <summary>Rebuilds the exception from its serialized form.</summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

End Class
