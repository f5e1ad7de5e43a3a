Imports System.Data.SqlClient
Imports System.Data.OleDb

Namespace Global.TTDataAccess.FRW.TTDataAccess

    ''' <summary>
    ''' Runs stored procedures on a connection that the caller opens and closes. Values come by
    ''' position: the procedure's parameters are derived and filled in order, and a trailing
    ''' parameter that the caller does not send goes as NULL.
    ''' </summary>
    Public Class DataAccess

        Enum UdtCnnType
            SqlCon
            DeleteCnn
            InsertCnn
            EXECUTE_SCALAR
            EXECUTE_NON_QUERY
            DATA_READER
        End Enum

        Public Property propDBType As String

        Public Function FuncOpenConnection(ByVal cnStr As String, ByVal connection As SqlConnection) As Boolean
            connection.ConnectionString = cnStr
            connection.Open()
            Return connection.State = ConnectionState.Open
        End Function

        Public Function FuncSPRtnDS(ByVal connection As SqlConnection, ByVal procedure As String, ByVal colParam As Collection) As DataSet
            Dim ds As New DataSet
            Dim cmd As SqlCommand = FuncPrepareCommand(connection, procedure, colParam)
            If TypeOf cmd Is OleDbCommand Then
                Call New OleDbDataAdapter(cmd).Fill(ds)
            Else
                Call New SqlDataAdapter(cmd).Fill(ds)
            End If
            Return ds
        End Function

        ''' <summary>
        ''' EXECUTE_SCALAR gives the scalar and DATA_READER the open reader of the connection's own
        ''' provider. Every other type runs the procedure as a non-query and gives True.
        ''' </summary>
        Public Function FuncExecuteSP(ByVal connection As SqlConnection, ByVal procedure As String, ByVal colParam As Collection, ByVal type As UdtCnnType) As Object
            Dim cmd As SqlCommand = FuncPrepareCommand(connection, procedure, colParam)
            Select Case type
                Case UdtCnnType.EXECUTE_SCALAR
                    Return cmd.ExecuteScalar()
                Case UdtCnnType.DATA_READER
                    If TypeOf cmd Is OleDbCommand Then Return CType(cmd, OleDbCommand).ExecuteReader()
                    Return cmd.ExecuteReader()
                Case Else
                    cmd.ExecuteNonQuery()
                    Return True
            End Select
        End Function

        Private Function FuncPrepareCommand(ByVal connection As SqlConnection, ByVal procedure As String, ByVal colParam As Collection) As SqlCommand
            Dim cmd As SqlCommand
            Dim i As Integer
            If TypeOf connection Is OleDbConnection Then
                cmd = New OleDbCommand(procedure, connection)
            Else
                cmd = New SqlCommand(procedure, connection)
            End If
            cmd.CommandType = CommandType.StoredProcedure
            SqlCommandBuilder.DeriveParameters(cmd)
            For i = 0 To cmd.Parameters.Count - 1
                If i < colParam.Count Then
                    cmd.Parameters(i).Value = colParam(i + 1)
                Else
                    cmd.Parameters(i).Value = DBNull.Value
                End If
            Next
            Return cmd
        End Function

    End Class

End Namespace
