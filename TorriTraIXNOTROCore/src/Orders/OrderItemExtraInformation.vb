Namespace Orders
    ''' <summary>
    ''' Name/value pairs an order item carries (for example BVDISPLAYSKU), kept as a DataSet so that
    ''' they travel to and from the database as XML.
    ''' </summary>
    <Serializable()> _
    Public Class OrderItemExtraInformation
        Inherits DataSet

        Public Sub New()
            MyBase.New("OrderItemExtraInformation")
            Dim t As DataTable = Tables.Add("ExtraInformationDictionary")
            t.Columns.Add("Key", GetType(String))
            t.Columns.Add("Value", GetType(String))
        End Sub

        Public ReadOnly Property ExtraInformationDictionary() As DataTable
            Get
                Return Tables("ExtraInformationDictionary")
            End Get
        End Property

    End Class
End Namespace
