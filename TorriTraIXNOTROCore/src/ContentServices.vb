Imports TorriTra.IXNOTRO.DataLayer

''' <summary>
''' Static wrappers over the data layer for site content. Each call creates and disposes its own
''' DataFunctions.
''' </summary>
Public NotInheritable Class ContentServices

    Private Sub New()
    End Sub

    Public NotInheritable Class Policies

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The description of the first policy of the type, or an empty string when there is none.
        ''' </summary>
        Public Shared Function GetDescriptionOnlyByType(ByVal type As Content.PolicyTypes) As String
            Dim result As String = String.Empty
            Dim data As New DataFunctions(WebAppSettings.ConnectionString)
            Dim dt As DataTable = data.Policies_GetAllByType(CInt(type))
            data.Dispose()
            data = Nothing
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                If Not dt.Rows(0).IsNull("Description") Then result = CType(dt.Rows(0).Item("Description"), String)
            End If
            Return result
        End Function

    End Class

    Public NotInheritable Class Countries

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns Nothing for an unknown code.
        ''' </summary>
        Public Shared Function GetByCode(ByVal code As String) As Content.Country
            Dim result As Content.Country = Nothing
            Dim data As New DataFunctions(WebAppSettings.ConnectionString)
            Dim dt As DataTable = data.Country_Load(code)
            data.Dispose()
            data = Nothing
            If dt.Rows.Count > 0 Then
                result = New Content.Country
                With dt.Rows(0)
                    result.Code = CType(.Item("Code"), String)
                    result.DisplayName = CType(.Item("DisplayName"), String)
                    result.Active = (CInt(.Item("Active")) = 1)
                    If Not .IsNull("UPSCode") Then result.ISO2 = CType(.Item("UPSCode"), String)
                End With
            End If
            Return result
        End Function

        ''' <summary>
        ''' The two-letter ISO code the carriers take, "ZZ" for an unknown country.
        ''' </summary>
        Public Shared Function GetISOCode(ByVal code As String) As String
            Dim c As Content.Country = GetByCode(code)
            If c Is Nothing Then Return New Content.Country().ISO2
            Return c.ISO2
        End Function

    End Class

End Class
