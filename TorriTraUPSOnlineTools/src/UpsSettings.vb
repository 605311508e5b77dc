''' <summary>
''' The account a request to the UPS online tools is made with: the developer access license,
''' the user name and password, and the server address the requests go to.
''' </summary>
<Serializable()> _
Public Class UpsSettings

    Private _userID As String = String.Empty
    Private _password As String = String.Empty
    Private _serverUrl As String = String.Empty
    Private _license As String = String.Empty

    Public Property UserID() As String
        Get
            Return _userID
        End Get
        Set(ByVal value As String)
            _userID = value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return _password
        End Get
        Set(ByVal value As String)
            _password = value
        End Set
    End Property

    Public Property ServerUrl() As String
        Get
            Return _serverUrl
        End Get
        Set(ByVal value As String)
            _serverUrl = value
        End Set
    End Property

    ''' <summary>The access license number UPS issued for the developer key.</summary>
    Public Property License() As String
        Get
            Return _license
        End Get
        Set(ByVal value As String)
            _license = value
        End Set
    End Property

End Class
