Imports System
Imports System.Data
Imports TorriTra.IXNOTRO.DataLayer

Namespace Payment
''' <summary>
''' Thin pass-through over DataFunctions for listing payment cards and toggling them.
''' </summary>
Public Class PaymentCards

  Private _data As DataFunctions
  ''' <summary>
  ''' Each instance builds its own DataFunctions from the configured connection string.
  ''' </summary>
  Public Sub New()
    _data = New DataFunctions(WebAppSettings.ConnectionString)
  End Sub

  Public Function ToDataTable() As DataTable
    Return _data.PaymentCards_GetAll
  End Function

  Public Function ActiveToDataTable() As DataTable
    Return _data.PaymentCards_GetAllActive
  End Function

  ''' <summary>
  ''' The ID and active flag are passed on as strings unchanged.
  ''' </summary>
  Public Function UpdateMethod(ByVal sID As String, ByVal active As String) As Boolean
    Return _data.PaymentCards_Update(sID, active)
  End Function


End Class
End Namespace
