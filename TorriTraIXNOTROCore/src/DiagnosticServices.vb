''' <summary>
''' Reads file version data for files under the running web application's physical folder, so it
''' needs a current HttpContext. Both string helpers root the name with Path.Combine and pass it to
''' GetAssemblyVersionInfo, which combines again; because the path is already rooted, Combine
''' returns it unchanged. They return ProductVersion or ProductName, or "Unknown" when the info is
''' Nothing.
''' </summary>
Public NotInheritable Class DiagnosticServices

	#Region " DiagnosticServices Fascade "
	
	Private Sub New()
	End Sub

	#End Region

	' Try to get information about the assembly.
	Public Shared Function GetAssemblyVersionInfo(ByVal assemblyFileName As String) As FileVersionInfo
		assemblyFileName = IO.Path.Combine(System.Web.HttpContext.Current.Request.PhysicalApplicationPath, assemblyFileName)
		Dim info As FileVersionInfo
		info = FileVersionInfo.GetVersionInfo(assemblyFileName)
		Return info
	End Function

	Public Shared Function GetAssemblyVersionNumber(ByVal assemblyFileName As String) As String
		assemblyFileName = IO.Path.Combine(System.Web.HttpContext.Current.Request.PhysicalApplicationPath, assemblyFileName)
		Dim info As FileVersionInfo = GetAssemblyVersionInfo(assemblyFileName)
		If Not info Is Nothing Then
			Return info.ProductVersion
		End If
		Return "Unknown"
	End Function

	Public Shared Function GetAssemblyProductName(ByVal assemblyFileName As String) As String
		assemblyFileName = IO.Path.Combine(System.Web.HttpContext.Current.Request.PhysicalApplicationPath, assemblyFileName)
		Dim info As FileVersionInfo = GetAssemblyVersionInfo(assemblyFileName)
		If Not info Is Nothing Then
			Return info.ProductName
		End If
		Return "Unknown"
	End Function

End Class
