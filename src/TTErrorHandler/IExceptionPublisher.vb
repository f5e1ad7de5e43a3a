' Defines one publish contract taking an exception and two name-value collections.
Imports System.Collections.Specialized

Namespace TTErrorHandler

Public Interface IExceptionPublisher
    Sub Publish(ByVal exception As Exception, ByVal additionalInfo As NameValueCollection, ByVal configSettings As NameValueCollection)
End Interface

End Namespace
