' Holds an error code, a message and a flag for showing it to the user.
Namespace Pipelines
    Public Structure PipeLineResponseError
        Dim ErrorCode As String
        Dim ErrorMessage As String
        Dim DisplayToUser As Boolean
    End Structure
End Namespace
