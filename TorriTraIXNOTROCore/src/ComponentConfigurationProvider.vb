Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Collections

Imports TorriTra.IXNOTRO.DataLayer

''' <summary>
''' Reads and writes per-component settings through DataFunctions and stores each value encrypted
''' with a DES key built from the component ID.
''' </summary>
Public Class ComponentConfigurationProvider
	Implements TorriTra.IXNOTRO.Interfaces.IConfigurationProvider

	''' <summary>
	''' Created once in the constructor from the application connection string; Dispose sets it to
	''' Nothing, so the settings methods are to be called only before Dispose.
	''' </summary>
	Private _DataProvider As TorriTra.IXNOTRO.DataLayer.DataFunctions
	''' <summary>
	''' Rebuilt on every call from the component ID written twice, so ID "abc" gives key text
	''' "abcabc"; a value saved under one component ID decodes only when read back with that same
	''' ID.
	''' </summary>
	Private _crypto As TorriTra.Encryption.DesEncryption
	Public Sub New()
		_DataProvider = New DataFunctions(WebAppSettings.ConnectionString)
	End Sub


	''' <summary>
	''' Maps each row's settingName to its decrypted settingValue; a Nothing table yields an empty
	''' Hashtable, and Hashtable.Add throws if two rows share a name.
	''' </summary>
	Public Function GetAllSettings(ByVal componentID As String) As Hashtable Implements TorriTra.IXNOTRO.Interfaces.IConfigurationProvider.GetAllSettings
		_crypto = New TorriTra.Encryption.DesEncryption(componentID & componentID)
		Dim ht As New Hashtable
		Dim dt As DataTable = Me._DataProvider.ComponentSettings_GetAllSettings(componentID)
		If Not dt Is Nothing Then
			For row As Integer = 0 To dt.Rows.Count - 1
				With dt.Rows(row)
					ht.Add(.Item("settingName"), _crypto.Decode(CType(.Item("settingValue"), String)))
				End With
			Next
		End If

		Return ht
	End Function


	''' <summary>
	''' Decodes the single stored value with the same ID-derived key used by SaveSetting.
	''' </summary>
	Public Function GetSetting(ByVal componentID As String, ByVal name As String) As String Implements TorriTra.IXNOTRO.Interfaces.IConfigurationProvider.GetSetting
		_crypto = New TorriTra.Encryption.DesEncryption(componentID & componentID)
		Return _crypto.Decode(Me._DataProvider.ComponentSettings_GetSetting(componentID, name))
	End Function

	''' <summary>
	''' Encodes the plain value before handing it to the data layer, and returns that layer's
	''' success flag unchanged.
	''' </summary>
	Public Function SaveSetting(ByVal componentID As String, ByVal name As String, ByVal value As String) As Boolean Implements TorriTra.IXNOTRO.Interfaces.IConfigurationProvider.SaveSetting
		_crypto = New TorriTra.Encryption.DesEncryption(componentID & componentID)
		Return Me._DataProvider.ComponentSettings_SaveSetting(componentID, name, _crypto.Encode(value))
	End Function

	Public Sub Dispose() Implements TorriTra.IXNOTRO.Interfaces.IConfigurationProvider.Dispose
		_DataProvider = Nothing
	End Sub

	''' <summary>
	''' Returns the same connection string the constructor gives to DataFunctions.
	''' </summary>
	Public Function GetConnectionString() As String Implements TorriTra.IXNOTRO.Interfaces.IConfigurationProvider.GetConnectionString
		Return WebAppSettings.ConnectionString
	End Function

End Class
