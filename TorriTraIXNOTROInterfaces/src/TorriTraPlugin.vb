''' <summary>
''' What the plug-in loader looks for in a plug-in folder: a public class implementing this interface.
''' </summary>
Public Interface ITorriTraPlugin
    Property ComponentID() As String
    Property AssemblyFileName() As String
    Sub Configure(ByVal host As Object, ByVal settings As IConfigurationProvider)
End Interface

''' <summary>
''' Base of every plug-in. A plug-in sets its ComponentID when it is created; the loader sets
''' AssemblyFileName; the host calls Configure before use, handing itself and its settings store.
''' </summary>
Public Class TorriTraPlugin
    Implements ITorriTraPlugin

    Private _ComponentID As String = ""
    Private _AssemblyFileName As String = ""
    Private _Host As Object
    Private _Settings As IConfigurationProvider

    Public Property ComponentID() As String Implements ITorriTraPlugin.ComponentID
        Get
            Return _ComponentID
        End Get
        Set(ByVal Value As String)
            _ComponentID = Value
        End Set
    End Property

    Public Property AssemblyFileName() As String Implements ITorriTraPlugin.AssemblyFileName
        Get
            Return _AssemblyFileName
        End Get
        Set(ByVal Value As String)
            _AssemblyFileName = Value
        End Set
    End Property

    Protected ReadOnly Property Host() As Object
        Get
            Return _Host
        End Get
    End Property

    Protected ReadOnly Property Settings() As IConfigurationProvider
        Get
            Return _Settings
        End Get
    End Property

    Public Overridable Sub Configure(ByVal host As Object, ByVal settings As IConfigurationProvider) Implements ITorriTraPlugin.Configure
        _Host = host
        _Settings = settings
    End Sub

End Class
