' Receives exceptions from the Exception Management Application Block and writes each one to the
' application's own EventLog as a single text entry.
Option Explicit On 
Option Strict On

Imports System
Imports System.Collections.Specialized


Namespace Exceptions

    <Serializable()> _
    Public Class GarbeTorEventLogPublisher
        Implements Microsoft.ApplicationBlocks.ExceptionManagement.IExceptionPublisher

#Region " Implements Microsoft.ApplicationBlocks.ExceptionManagement.IExceptionPublisher "

        Public Sub Publish(ByVal exception As System.Exception, ByVal additionalInfo As System.Collections.Specialized.NameValueCollection, ByVal configSettings As System.Collections.Specialized.NameValueCollection) Implements Microsoft.ApplicationBlocks.ExceptionManagement.IExceptionPublisher.Publish
            Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder
            Dim key As String

            ' The header and the additional-info pairs are written only when additionalInfo is
            ' supplied, with each pair on its own line as key: value.
            If Not additionalInfo Is Nothing Then

                sb.AppendFormat("------- Exception Log Entry ------- {0}", Environment.NewLine)
                sb.AppendFormat("{0}General Information{0}", Environment.NewLine)
                sb.AppendFormat("{0}Additional Info:", Environment.NewLine)

                For Each key In additionalInfo
                    sb.AppendFormat("{0}{1}: {2}", Environment.NewLine, key, additionalInfo.Get(key))
                Next

            End If

            Dim source As String = String.Empty

            If Not exception Is Nothing Then

                sb.AppendFormat("{0}Exception Information {1}", Environment.NewLine, exception.Message.ToString())
                ' The stack trace is passed as the event source. With no exception, the source
                ' stays an empty string and the text records No Exception.
                source = exception.StackTrace
            Else
                sb.AppendFormat("{0}{0}No Exception.{0}", Environment.NewLine)

            End If

            ' One entry is logged per call, whichever parts were present.
            EventLog.LogEvent(source, sb.ToString())

        End Sub

#End Region

    End Class

End Namespace
