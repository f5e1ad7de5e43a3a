Namespace TTErrorHandler

''' <summary>
''' The base of the library's own exceptions.
''' </summary>
<Serializable()> _
Public Class BaseApplicationException
    Inherits ApplicationException

    Public Sub New()
        MyBase.New()
    End Sub
End Class

End Namespace
