' Data access for vendors, matching the manufacturer routines but using the Vendor calls of
' DataFunctions. It lists vendors, optionally within a starting and ending character range, and
' builds a per-table count array. It also loads one Vendor from its first row and saves, updates
' or deletes records. Each method owns a fresh DataFunctions and disposes it before returning. The
' vendor's Address moves to and from the database as XML.
#Region " Namespaces "

Imports TorriTra.IXNOTRO.Core.Contacts
Imports TorriTra.IXNOTRO.DataLayer

#End Region

Partial Public NotInheritable Class ContactServices

    Public NotInheritable Class Vendors

#Region " Constructor "

        ''' <summary>
        ''' The private constructor leaves only the Shared methods usable.
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

#Region " Methods "

        Public Shared Function ListVendors() As DataTable
            Dim data As New DataFunctions(WebAppSettings.ConnectionString)
            Dim result As DataTable = data.Vendor_GetAll()
            data.Dispose()
            data = Nothing
            Return result
        End Function

        Public Shared Function ListVendorsAlphabetical(ByVal startCharacter As String, ByVal endCharacter As String) As DataTable
            '1) If the starting character is supposed to be a bang (!), replace it with the expected empty char of null.
            If startCharacter = "!" Then startCharacter = vbNullChar
            ' The range is handed to Vendor_GetAllAlphabetical after a leading "!" has been
            ' replaced; endCharacter is never altered.
            Dim data As New DataFunctions(WebAppSettings.ConnectionString)
            Dim result As DataTable = data.Vendor_GetAllAlphabetical(startCharacter, endCharacter)
            data.Dispose()
            data = Nothing
            Return result
        End Function

        Public Shared Function ListVendorsAlphabeticalCount() As Integer()
            ' The array has 27 slots, 0 to 26. Slots with no matching table, or whose table has no
            ' rows, stay 0.
            Dim result(26) As Integer
            Dim data As New DataFunctions(WebAppSettings.ConnectionString)
            Try
                Dim x As Integer = 0
                'First initialize all counts to zero.
                For x = 0 To 25
                    result(x) = 0
                Next

                Dim dataSet As DataSet = data.Vendor_GetAllAlphabeticalCounts
                If dataSet IsNot Nothing Then
                    'Return the first row of each table
                    For i As Integer = 0 To dataSet.Tables.Count - 1
                        ' Slot i receives the first cell of table i. For example, a three-table
                        ' DataSet with first cells 4, 0 and 7 gives 4, 0, 7, and the remaining
                        ' slots stay 0.
                        If dataSet.Tables(i).Rows.Count > 0 Then result(i) = CType(dataSet.Tables(i).Rows(0)(0), Integer)
                    Next
                End If
                dataSet = Nothing
            Catch ex As Exception
                Trace.Write(ex.Message)
                ' The method returns Nothing on any exception here, such as a DBNull count or too
                ' many tables, so callers must check it before use.
                result = Nothing
            End Try
            data.Dispose()
            data = Nothing
            Return result
        End Function

        Public Shared Function GetVendor(ByVal vendorID As Integer) As Vendor
            Dim result As New Vendor
            Dim data As New DataFunctions(WebAppSettings.ConnectionString)
            ' The method returns Nothing when Vendor_Load yields no table or an empty one. Only
            ' the first row is mapped, and DisplayName and EmailAddress must be non-null for CType
            ' to succeed.
            Dim dt As DataTable = data.Vendor_Load(vendorID)
            If Not dt Is Nothing Then
                If dt.Rows.Count > 0 Then
                    Dim row As DataRow = dt.Rows(0)
                    result.ID = CType(row("id"), Integer)
                    result.DisplayName = CType(row("DisplayName"), String)
                    result.EmailAddress = CType(row("EmailAddress"), String)
                    If Not row.IsNull("Address") Then
                        result.Address.FromXml(CType(row("Address"), String))
                    End If
                    row = Nothing
                Else
                    result = Nothing
                End If
            Else
                result = Nothing
            End If
            dt = Nothing
            data.Dispose()
            data = Nothing
            Return result
        End Function

        Public Shared Function CreateNew(ByRef v As Vendor) As Boolean
            Dim result As Boolean = False
            Dim data As New DataFunctions(WebAppSettings.ConnectionString)
            Try
                Dim tempID As Integer = -1
                ' The vendor ID is written back into v only when the save returns an ID above 0. A
                ' zero or negative ID, or any caught exception, returns False and leaves v.ID as
                ' it was.
                tempID = data.Vendor_Save(v.DisplayName, v.EmailAddress, v.Address.ToXml)
                If tempID > 0 Then
                    v.ID = tempID
                    result = True
                Else
                    tempID = -1
                    result = False
                End If
            Catch ex As Exception
                Trace.Write(ex.Message)
            End Try
            data.Dispose()
            data = Nothing
            Return result
        End Function

        Public Shared Function Update(ByRef v As Vendor) As Boolean

            Dim result As Boolean = False
            Dim data As New DataFunctions(WebAppSettings.ConnectionString)
            Try
                ' The ID is passed as a string, so 42 becomes "42". An exception is traced and
                ' gives False.
                result = data.Vendor_Update(CStr(v.ID), v.DisplayName, v.EmailAddress, v.Address.ToXml)
            Catch ex As Exception
                Trace.Write(ex.Message)
            End Try
            data.Dispose()
            data = Nothing
            Return result

        End Function

        Public Shared Function Delete(ByVal vendorID As Integer) As Boolean

            Dim data As New DataFunctions(WebAppSettings.ConnectionString)
            Dim result As Boolean = False
            ' Without a Try, a failure in Vendor_Delete propagates to the caller rather than
            ' becoming False.
            result = data.Vendor_Delete(vendorID)
            data.Dispose()
            data = Nothing
            Return result

        End Function

#End Region

    End Class

End Class
