''' <summary>
''' Where a plug-in keeps its settings, one set per ComponentID.
''' </summary>
Public Interface IConfigurationProvider
    Function GetAllSettings(ByVal componentID As String) As Hashtable
    Function GetSetting(ByVal componentID As String, ByVal name As String) As String
    Function SaveSetting(ByVal componentID As String, ByVal name As String, ByVal value As String) As Boolean
    Function GetConnectionString() As String
    Sub Dispose()
End Interface
