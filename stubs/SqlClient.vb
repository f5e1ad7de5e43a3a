' Stand-in for System.Data.SqlClient: SQL Server can't run here, so each call the project makes is
' handed on to MariaDB through MySqlConnector. Only the members that the project calls are here.
Imports MySqlConnector

Namespace System.Data.SqlClient

    Public Class SqlConnection
        Implements IDisposable
        Friend ReadOnly Inner As New MySqlConnection

        Public Property ConnectionString As String
            Get
                Return Inner.ConnectionString
            End Get
            Set(ByVal value As String)
                Inner.ConnectionString = value
            End Set
        End Property

        Public ReadOnly Property State As ConnectionState
            Get
                Return Inner.State
            End Get
        End Property

        Public Sub Open()
            Inner.Open()
        End Sub

        Public Sub Close()
            Inner.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

    Public Class SqlCommand
        Friend ReadOnly Inner As MySqlCommand

        Public Sub New(ByVal cmdText As String, ByVal connection As SqlConnection)
            Inner = New MySqlCommand(cmdText, connection.Inner)
        End Sub

        Public Property CommandType As CommandType
            Get
                Return Inner.CommandType
            End Get
            Set(ByVal value As CommandType)
                Inner.CommandType = value
            End Set
        End Property

        ''' <summary>
        ''' This stub hands out MySqlConnector's MySqlParameterCollection rather than
        ''' SqlParameterCollection, so AddWithValue and the indexer give MySqlParameter objects.
        ''' </summary>
        Public ReadOnly Property Parameters As MySqlParameterCollection
            Get
                Return Inner.Parameters
            End Get
        End Property

        Public Function ExecuteNonQuery() As Integer
            Return Inner.ExecuteNonQuery()
        End Function

        Public Function ExecuteScalar() As Object
            Return Inner.ExecuteScalar()
        End Function

        Public Function ExecuteReader() As SqlDataReader
            Return New SqlDataReader(Inner.ExecuteReader())
        End Function
    End Class

    Public Class SqlCommandBuilder
        Public Shared Sub DeriveParameters(ByVal command As SqlCommand)
            ' SQL Server's DeriveParameters puts a @RETURN_VALUE parameter first. This stub passes
            ' the call to MySqlConnector, which derives the parameters from the MariaDB routine's
            ' own definition.
            MySqlCommandBuilder.DeriveParameters(command.Inner)
        End Sub
    End Class

    Public Class SqlDataAdapter
        Private ReadOnly Inner As MySqlDataAdapter

        Public Sub New(ByVal selectCommand As SqlCommand)
            Inner = New MySqlDataAdapter(selectCommand.Inner)
        End Sub

        Public Function Fill(ByVal dataSet As DataSet) As Integer
            Return Inner.Fill(dataSet)
        End Function
    End Class

    Public Class SqlDataReader
        Implements IDisposable
        Private ReadOnly Inner As MySqlDataReader

        Friend Sub New(ByVal reader As MySqlDataReader)
            Inner = reader
        End Sub

        Public Function Read() As Boolean
            Return Inner.Read()
        End Function

        Public ReadOnly Property FieldCount As Integer
            Get
                Return Inner.FieldCount
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal ordinal As Integer) As Object
            Get
                Return Inner(ordinal)
            End Get
        End Property

        Public Function GetName(ByVal ordinal As Integer) As String
            Return Inner.GetName(ordinal)
        End Function

        Public Sub Close()
            Inner.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

End Namespace
