' Turns an error code into message text through two shared overloads on an exception type whose
' private constructor blocks outside instantiation.
Imports LORDETRA.FRW.TTErrorHandler
Imports LORDETRA.FRW.TTDeveloper
Namespace TTErrorHandler

<Serializable()> _
Public Class TTException
    Inherits BaseApplicationException
    Shared TTErrMsg As String
    Shared ObjDeveloper As New StrManip
    Private Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Looks the code up as an en-US MSG resource and falls back to ErrDesc when that lookup
    ''' returns empty. The result is kept in a shared field.
    ''' </summary>
    Public Shared Function GetErrMsg(ByVal Errcode As Integer, ByVal ErrDesc As String, ByVal lang As String) As String
        TTErrMsg = ObjDeveloper.FNReadResource(CStr(Errcode), "en-US", "MSG")
        If TTErrMsg = "" Then
            TTErrMsg = ErrDesc
        End If
        Return TTErrMsg
    End Function

    Public Shared Function GetErrMsg(ByVal Errcode As Integer, ByVal ErrDesc As String, ByVal lang As String, ByVal Ex As Exception) As String
        TTErrMsg = Ex.Message
        Return TTErrMsg
    End Function
End Class

End Namespace
