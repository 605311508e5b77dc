' Part of the replacement for the Exception Management Application Block (see
' BaseApplicationException.vb).

''' <summary>
''' Something that records an exception somewhere (a log, a database, mail). additionalInfo
''' carries extra name/value details about where it happened; configSettings the publisher's
''' own settings. Either may be Nothing.
''' </summary>
Public Interface IExceptionPublisher
    Sub Publish(ByVal exception As Exception, ByVal additionalInfo As NameValueCollection, ByVal configSettings As NameValueCollection)
End Interface
