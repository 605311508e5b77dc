' Represents one payment method (ID, name, processor ID) and performs its load, insert, update,
' list and delete through a DataFunctions instance created in each constructor. The ID is kept as
' a string but converted with CInt for each data call, so it must be numeric. A new method is
' filled through Name and ProcessorID and then Save, which stores the new ID. An existing one is
' read with Load or the ID constructor and written back with Update.
Imports System.Data

Imports TorriTra.IXNOTRO
Imports TorriTra.IXNOTRO.DataLayer
Imports TorriTra.IXNOTRO.Core.Payment
Imports System.Xml.Serialization

Namespace Payment
<Serializable(), XmlType(Namespace:="http://schemas.example/2004/05/17/Payment/PaymentMethod")> _
Public Class PaymentMethod

#Region " Constructor & Destructor "

    Public Sub New()
        sID = ""
        sName = ""
        sProcessorID = ""
        _data = New DataFunctions(WebAppSettings.ConnectionString)
    End Sub

    Public Sub New(ByVal id As String)
        sID = ""
        sName = ""
        sProcessorID = ""
        _data = New DataFunctions(WebAppSettings.ConnectionString)
        ' Throws ArgumentException when no row matches, so an instance built from an ID holds
        ' loaded data.
        If Not Me.Load(id) Then Throw New System.ArgumentException("Couldn't Load Payment Method " & id)
    End Sub

#End Region

#Region " Public Methods "

    Public Function Load(ByVal id As String) As Boolean
        Dim result As Boolean = False
        Dim dt As DataTable
        ' CInt throws on a non-numeric id. A Nothing or empty table leaves the fields unchanged
        ' and returns False.
        dt = _data.PaymentMethod_Load(CInt(id))
        If Not dt Is Nothing Then
            If (dt.Rows.Count > 0) Then
                With dt.Rows(0)
                    sID = .Item("id")
                    sName = .Item("name")
                    sProcessorID = .Item("processorid")
                End With
                result = True
            End If
        End If
        Return result
    End Function

    Public Function Update() As Boolean
        Return _data.PaymentMethod_Update(CInt(sID), sName, sProcessorID)
    End Function

    Public Function Save() As Integer
        Dim result As Integer = -1
        result = _data.PaymentMethod_Save(sName, sProcessorID)
        ' A result below 1 counts as a failed insert. For example, 0 or -1 throws, while 7 becomes
        ' the ID "7".
        If result < 1 Then Throw New System.ArgumentException("Couldn't Save New PaymentMethod!")
        sID = result.ToString
        Return result
    End Function

    Public Function GetAllToDataTable() As DataTable
        Return _data.PaymentMethod_GetAll()
    End Function


    ''' <summary>
    ''' Deletes by the given id rather than this instance's ID, and does not clear the loaded
    ''' fields.
    ''' </summary>
    Public Function DeleteMethod(ByVal id As String) As Boolean
        Return _data.PaymentMethod_Delete(CInt(id))
    End Function

#End Region

#Region " Private Methods & Functions "

    Private _data As DataFunctions

#End Region

#Region " Class Properties "

    'Private properties
    Private sID As String
    Private sName As String
    Private sProcessorID As String

    'ReadOnly
    Public ReadOnly Property ID() As String
        Get
            Return sID
        End Get
    End Property

    'ReadWrite
    Public Property Name() As String
        Get
            Return sName
        End Get
        Set(ByVal Value As String)
            sName = Value
        End Set
    End Property

    Public Property ProcessorID() As String
        Get
            Return sProcessorID
        End Get
        Set(ByVal Value As String)
            sProcessorID = Value
        End Set
    End Property

#End Region

End Class
End Namespace
