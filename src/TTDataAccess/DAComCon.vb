Imports System.Data.SqlClient

Namespace Global.TTDataAccess.FRW.TTDataAccess

    ''' <summary>
    ''' Runs stored procedures with named parameters on a connection kept per UniqueID. A call whose
    ''' UniqueID has no connection opens one with CBS_Config's connection string and closes it
    ''' after. Every call commits its own work, whatever connection type it passes.
    ''' </summary>
    Public Class DAComCon

        Enum UdtCnnType
            TTDefault = 0
            TTCon = 1
            TTBacPost = 2
            TTCredit = 3
            TTKnownTransactions = 4
            CmnSvrBranchCnn = 5
            NoTransaction = 6
            BeginTransaction = 7
        End Enum

        ''' <summary>
        ''' Connections registered by FuncCreateConnection, keyed by UniqueID with the default
        ''' case-sensitive comparer, so "u1" and "U1" are separate entries. Each stays open until
        ''' FuncCloseConnection, and FuncRun uses it instead of opening a new one.
        ''' </summary>
        Private ReadOnly colConnections As New Dictionary(Of String, SqlConnection)
        ''' <summary>
        ''' Read only when FuncRun finds no registered connection. GetCnStr reads the settings file
        ''' again on each such call.
        ''' </summary>
        Private ReadOnly objConfig As New Global.LORDETRA.FRW.CBS_Config.CBS_Config

        ''' <summary>
        ''' Open runs before the entry is stored, so a failed Open registers nothing. An entry
        ''' already held under UniqueID is overwritten, not closed.
        ''' </summary>
        Public Function FuncCreateConnection(ByVal UniqueID As String, ByVal cnStr As String) As Boolean
            Dim cn As New SqlConnection
            cn.ConnectionString = cnStr
            cn.Open()
            colConnections(UniqueID) = cn
            Return True
        End Function

        ''' <summary>
        ''' An unknown UniqueID changes nothing and still gives True.
        ''' </summary>
        Public Function FuncCloseConnection(ByVal UniqueID As String) As Boolean
            Dim cn As SqlConnection = Nothing
            If colConnections.TryGetValue(UniqueID, cn) Then
                cn.Close()
                colConnections.Remove(UniqueID)
            End If
            Return True
        End Function

        ''' <summary>
        ''' Names and values are paired by position. Returns the rows that the procedure affected.
        ''' </summary>
        Public Function FuncExecuteSP(ByVal UniqueID As String, ByVal procedure As String, ByVal colName As Collection, ByVal colValue As Collection, ByVal type As UdtCnnType) As Integer
            ' The type argument takes no part in the call. The lambda makes FuncRun run the
            ' command as a non-query.
            Return FuncRun(UniqueID, procedure, colName, colValue, Function(cmd) cmd.ExecuteNonQuery())
        End Function

        Public Function FuncSPRtnDS(ByVal UniqueID As String, ByVal procedure As String, Optional ByVal colName As Collection = Nothing, Optional ByVal colValue As Collection = Nothing) As DataSet
            Dim ds As New DataSet
            ' Fill's row count is dropped. The DataSet gets one table per result set that the
            ' procedure returns.
            FuncRun(UniqueID, procedure, colName, colValue, Function(cmd) New SqlDataAdapter(cmd).Fill(ds))
            Return ds
        End Function

        Private Function FuncRun(ByVal UniqueID As String, ByVal procedure As String, ByVal colName As Collection, ByVal colValue As Collection, ByVal run As Func(Of SqlCommand, Integer)) As Integer
            Dim cn As SqlConnection = Nothing
            Dim blnOwnConnection As Boolean = Not colConnections.TryGetValue(UniqueID, cn)
            Dim i As Integer
            If blnOwnConnection Then
                cn = New SqlConnection
                cn.ConnectionString = objConfig.GetCnStr
                cn.Open()
            End If
            Try
                Dim cmd As New SqlCommand(procedure, cn)
                cmd.CommandType = CommandType.StoredProcedure
                If colName IsNot Nothing Then
                    ' Collection indexes start at 1, and colValue is read at the same index. A
                    ' colValue with fewer items than colName therefore fails at the first missing
                    ' item.
                    For i = 1 To colName.Count
                        cmd.Parameters.AddWithValue(colName(i), colValue(i))
                    Next
                End If
                Return run(cmd)
            Finally
                ' Only a connection opened here is closed, even when run throws. A registered one
                ' stays open for the next call under the same UniqueID.
                If blnOwnConnection Then cn.Close()
            End Try
        End Function

    End Class

End Namespace
