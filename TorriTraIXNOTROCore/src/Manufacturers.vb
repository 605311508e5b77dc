' Data access for manufacturers. It lists all manufacturers or those in a name range, counts them
' per table of an alphabetical DataSet, loads one Manufacturer, and creates, updates or deletes
' records. Each method opens its own DataFunctions with WebAppSettings.ConnectionString and
' disposes it before returning. The Address is stored as XML, written with Address.ToXml and read
' back with Address.FromXml. CreateNew writes the new database ID back into the ByRef Manufacturer
' passed in.
#Region " Namespaces "

Imports TorriTra.IXNOTRO.Core.Contacts
Imports TorriTra.IXNOTRO.DataLayer

#End Region

Partial Public NotInheritable Class ContactServices

    Public NotInheritable Class Manufacturers

#Region " Constructor "

        ''' <summary>
        ''' The private constructor leaves only the Shared methods usable.
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

#Region " Methods "

        Public Shared Function ListManufacturers() As DataTable
            Dim data As New DataFunctions(WebAppSettings.ConnectionString)
            Dim result As DataTable = data.Manufacturer_GetAll
            data.Dispose()
            data = Nothing
            Return result
        End Function

        Public Shared Function ListManufacturersAlphabetical(ByVal startCharacter As String, ByVal endCharacter As String) As DataTable
            '1) If the starting character is supposed to be a bang (!), replace it with the expected empty char of null.
            If startCharacter = "!" Then startCharacter = vbNullChar
            ' endCharacter is passed unchanged; only a leading "!" start value is rewritten before
            ' the query.
            Dim data As New DataFunctions(WebAppSettings.ConnectionString)
            Dim result As DataTable = data.Manufacturer_GetAllAlphabetical(startCharacter, endCharacter)
            data.Dispose()
            data = Nothing
            Return result
        End Function

        Public Shared Function ListManufacturersAlphabeticalCount() As Integer()
            ' Dim result(26) declares 27 slots, indexed 0 to 26. The loop below zeroes 0 to 25,
            ' and slot 26 keeps the Integer default of 0.
            Dim result(26) As Integer
            Dim data As New DataFunctions(WebAppSettings.ConnectionString)
            Try
                Dim x As Integer = 0
                'First initialize all counts to zero.
                For x = 0 To 25
                    result(x) = 0
                Next

                Dim dataSet As DataSet = data.Manufacturer_GetAllAlphabeticalCounts
                If dataSet IsNot Nothing Then
                    'Return the first row of each table
                    For i As Integer = 0 To dataSet.Tables.Count - 1
                        ' Slot i takes the first cell of table i, so the slot order follows the
                        ' table order of the DataSet. A table with no rows leaves its slot at 0.
                        If dataSet.Tables(i).Rows.Count > 0 Then result(i) = CType(dataSet.Tables(i).Rows(0)(0), Integer)
                    Next
                End If
                dataSet = Nothing
            Catch ex As Exception
                Trace.Write(ex.Message)
                ' Any exception here means the caller gets Nothing instead of an array. Examples
                ' are a DBNull first cell failing CType, or more tables than slots. Callers must
                ' test for Nothing before indexing.
                result = Nothing
            End Try
            data.Dispose()
            data = Nothing
            Return result
        End Function

        Public Shared Function GetManufacturer(ByVal manufacturerID As Integer) As Manufacturer
            Dim result As New Manufacturer
            Dim data As New DataFunctions(WebAppSettings.ConnectionString)
            ' Only the first row is read, and the method returns Nothing when there is no table or
            ' no rows. DisplayName and EmailAddress must not be DBNull, because CType to String
            ' would throw. Address is filled only when its column holds XML.
            Dim dt As DataTable = data.Manufacturer_Load(manufacturerID)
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

        Public Shared Function CreateNew(ByRef m As Manufacturer) As Boolean
            Dim result As Boolean = False
            Dim data As New DataFunctions(WebAppSettings.ConnectionString)
            Try
                Dim tempID As Integer = -1
                ' The Address is saved as XML from ToXml. A returned ID above 0 means success and
                ' is copied into m.ID. An ID of 0 or less leaves m.ID unchanged and gives False.
                tempID = data.Manufacturer_Save(m.DisplayName, m.EmailAddress, m.Address.ToXml)
                If tempID > 0 Then
                    m.ID = tempID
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

        Public Shared Function Update(ByRef m As Manufacturer) As Boolean
            Dim result As Boolean = False
            Dim data As New DataFunctions(WebAppSettings.ConnectionString)
            Try
                ' m.ID must already identify a saved manufacturer. An exception is written to
                ' Trace and the method returns False.
                result = data.Manufacturer_Update(m.ID, m.DisplayName, m.EmailAddress, m.Address.ToXml)
            Catch ex As Exception
                Trace.Write(ex.Message)
            End Try
            data.Dispose()
            data = Nothing
            Return result
        End Function

        Public Shared Function Delete(ByVal manufacturerID As Integer) As Boolean
            Dim data As New DataFunctions(WebAppSettings.ConnectionString)
            Dim result As Boolean = False
            ' There is no Try here, so a data-layer exception reaches the caller instead of
            ' returning False.
            result = data.Manufacturer_Delete(manufacturerID)
            data.Dispose()
            data = Nothing
            Return result
        End Function

#End Region

    End Class

End Class
