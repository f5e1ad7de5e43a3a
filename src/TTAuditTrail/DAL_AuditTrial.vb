' Records audit events in two ways: by running a stored procedure through the data-access
' component, and by writing an entry to a local Windows event log. The UI-facing wrapper adds the
' current time of day to a caller's date text and passes it on to the database insert. Each insert
' opens and closes its own connection keyed by the caller's unique ID, so no setup call is needed
' first.
Imports LORDETRA.FRW.TTErrorHandler
Imports TTDataAccess.FRW
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Data.OleDb
Namespace TTAuditTrail
Public Class DAL_AuditTrial
    Private objErr As New FRW.TTErrorHandler.ErrorHandler
    Private objDB As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objConfig As New FRW.CBS_Config.CBS_Config
    Private colResult() As Collection
    Private colDisplay As New Collection
    Private lngRows As Long
    Private lngCols As Long
    Private lngLoop As Long
    Private drSqlRead As SqlDataReader
    Private droleRead As OleDbDataReader
    Private drSqlReaddel As SqlDataReader
    Private droleReaddel As OleDbDataReader

    Public Function InsertAudit(ByVal UniqueID As String, _
                                ByVal AccessType As String, _
                                ByVal UserId As String, _
                                ByVal ResId As String, _
                                ByVal OprnTime As String, _
                                ByVal Oprn As String) As Boolean

        ' Parameter names and values are matched by position, so both collections must be filled
        ' in the same order.
        Dim ColName As Collection
        Dim ColValues As Collection
        Try
            ColName = New Collection
            ColValues = New Collection

            ColName.Add("@AccessType")
            ColName.Add("@UserId")
            ColName.Add("@ResID")
            ColName.Add("@OprnTime")
            ColName.Add("@Oprn")

            ColValues.Add(AccessType)
            ColValues.Add(UserId)
            ColValues.Add(ResId)
            ColValues.Add(OprnTime)
            ColValues.Add(Oprn)

            ' The connection is registered under UniqueID. The Finally block closes that same key
            ' even when the procedure call throws, and any error reaches the caller unchanged.
            objDB.FuncCreateConnection(UniqueID, objConfig.GetCnStr)
            objDB.FuncExecuteSP(UniqueID, "SAM_sInsAuditLog", ColName, ColValues, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtCnnType.CmnSvrBranchCnn)
            Return True

        Catch ex As Exception
            Throw
        Finally
            objDB.FuncCloseConnection(UniqueID)
        End Try

    End Function
    Public Function UpdateEventLog(ByVal AccessType As String, ByVal UserName As String, ByVal BranchName As String, ByVal EventTime As String, Optional ByVal ScreenName As String = "", Optional ByVal Operation As String = "") As Boolean

        Dim StrEventMsg As String
        Try
            Dim eventView As New System.Diagnostics.EventLog("Audit Trial", Environment.MachineName, "Audit Trial")
            ' If the log is missing, any existing registration of the source is deleted first,
            ' because an event source can belong to only one log. The source is then created again
            ' for this log on the local machine.
            If Not System.Diagnostics.EventLog.Exists("Audit Trial") Then
                If System.Diagnostics.EventLog.SourceExists("RCBS") Then
                    System.Diagnostics.EventLog.DeleteEventSource("RCBS")
                End If
                System.Diagnostics.EventLog.CreateEventSource("RCBS", "Audit Trial", Environment.MachineName)
            End If

            ' The Time line takes the current clock. Empty optional screen and operation names
            ' still produce their labelled lines, giving six lines in all.
            StrEventMsg = "Access Type     :   " & AccessType & vbCrLf & "User Name       :   " & UserName & vbCrLf & "Branch Name     :   " & BranchName & vbCrLf & "Time            :   " & CStr(Now) & vbCrLf & "Screen Name     :   " & ScreenName & vbCrLf & "Operation       :   " & Operation
            eventView.WriteEntry(StrEventMsg)

            eventView.Close()
            Return True

        Catch ex As Exception

            ' The error handler runs first. The error log is written only when Err.Description
            ' afterwards differs from "Handled", and the error number is raised again either way.
            Call objErr.FuncErrDesc(ex, ErrorHandler.udtErrMsg.CustomisedErrMsg)
            If Err.Description <> "Handled" Then
                Call objErr.FuncWriteErrLog(Err.Number, Err.Description, ex.StackTrace)
            End If
            Err.Raise(Err.Number)
        End Try
    End Function
    Public Function FnCallFrmUIInsertAudit(ByVal StrUniqueid As String, ByVal AccessType As String, ByVal UserId As String, ByVal ResId As String, ByVal OprnDate As String, ByVal Oprn As String) As Boolean
        Try
            ' The time passed on is OprnDate, two spaces, then the time-of-day text, so date text
            ' D becomes "D  14:05:09.1234567".
            Return Me.InsertAudit(StrUniqueid, AccessType, UserId, ResId, OprnDate + "  " + Now.TimeOfDay.ToString(), Oprn)
        Catch ex As Exception
            Throw
        End Try

    End Function
End Class
End Namespace
