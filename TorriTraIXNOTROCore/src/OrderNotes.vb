' Reads and writes order notes through DataFunctions, creating one short-lived data-access object
' per call. GetNoteByID maps the stored AuditDate column into AuditDateUTC and returns an empty
' OrderNote when no row exists. CreateNew copies the generated ID back onto the caller's note.
Imports TorriTra.IXNOTRO.Core.Orders
Imports TorriTra.IXNOTRO.DataLayer

Partial Public NotInheritable Class OrderServices
    Public NotInheritable Class OrderNotes
        Private Sub New()
            'no public constructor
        End Sub
        ''' <summary>
        ''' Callers get a new OrderNote even when nothing is found. ID is set from noteID only when
        ''' a row came back, so a note that was not found keeps its default ID.
        ''' </summary>
        Public Shared Function GetNoteByID(ByVal noteID As Integer) As OrderNote
            Dim result As New OrderNote
            Dim dt As DataTable
            Dim df As DataFunctions

            df = New DataFunctions(WebAppSettings.ConnectionString)
            dt = df.OrderNote_Load(noteID)
            df.Dispose()
            df = Nothing

            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    result.ID = noteID
                    result.AuditDateUTC = CType(dt.Rows(0)("AuditDate"), Date)
                    result.Note = CType(dt.Rows(0)("Note"), String)
                    result.OrderID = CType(dt.Rows(0)("OrderID"), Integer)
                End If
            End If
            dt = Nothing

            Return result
        End Function

        Public Shared Function CreateNew(ByRef n As OrderNote) As Boolean
            Dim df As DataFunctions
            Dim i As Integer
            Dim Success As Boolean = False

            df = New DataFunctions(WebAppSettings.ConnectionString)

            i = 0
            Try
                i = df.OrderNote_Save(n.OrderID, n.AuditDateUTC, n.Note)
                ' Only a positive ID from the save counts as success. Exceptions are swallowed and
                ' reported as False, with n.ID unchanged.
                If i > 0 Then
                    n.ID = i
                    Success = True
                End If
            Catch ex As Exception
            End Try
            df.Dispose()
            df = Nothing

            Return Success
        End Function

        Public Shared Function Update(ByRef n As OrderNote) As Boolean
            Dim result As Boolean = False
            Dim df As DataFunctions

            df = New DataFunctions(WebAppSettings.ConnectionString)
            ' Returns the data layer's result; exceptions are not caught here.
            result = df.OrderNote_Update(n.ID, n.OrderID, n.AuditDateUTC, n.Note)
            df.Dispose()
            df = Nothing

            Return result
        End Function

        Public Shared Function Delete(ByVal noteID As Integer) As Boolean
            Dim result As Boolean = False
            Dim df As DataFunctions

            df = New DataFunctions(WebAppSettings.ConnectionString)
            ' Deletes by ID only; the data layer's Boolean is passed straight back.
            result = df.OrderNote_Delete(noteID)
            df.Dispose()
            df = Nothing

            Return result
        End Function
    End Class
End Class
