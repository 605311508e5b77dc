' Collects the outcome of a pipeline step: a Boolean result and a list of PipeLineResponseError
' entries.
Namespace Pipelines

	Public Class PipelineResponse
		Public Result As Boolean = True
		Public Errors As New ArrayList

		Private Sub AddErrorMessage(ByRef e As PipeLineResponseError)
			Me.Errors.Add(e)
		End Sub

		''' <summary>
		''' Adding an error leaves Result unchanged; callers set it themselves.
		''' </summary>
		Public Sub AddError(ByVal errorCode As String, ByVal errorMessage As String, ByVal displayToUser As Boolean)
			Dim e As New PipeLineResponseError
			e.ErrorCode = errorCode
			e.ErrorMessage = errorMessage
			e.DisplayToUser = displayToUser
			AddErrorMessage(e)
		End Sub

	End Class

End Namespace
