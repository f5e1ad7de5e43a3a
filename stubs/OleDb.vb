' Stand-in for System.Data.OleDb: the OLE DB providers are Windows COM, so these are thin subclasses
' of the SqlClient stand-in and reach the same MariaDB through MySqlConnector.
Imports System.Data.SqlClient

Namespace System.Data.OleDb

    Public Class OleDbConnection
        Inherits SqlConnection
    End Class

    Public Class OleDbCommand
        Inherits SqlCommand

        Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
            MyBase.New(cmdText, connection)
        End Sub

        Public Shadows Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(Inner.ExecuteReader())
        End Function
    End Class

    Public Class OleDbCommandBuilder
        Inherits SqlCommandBuilder
    End Class

    Public Class OleDbDataAdapter
        Inherits SqlDataAdapter

        Public Sub New(ByVal selectCommand As OleDbCommand)
            MyBase.New(selectCommand)
        End Sub
    End Class

    Public Class OleDbDataReader
        Inherits SqlDataReader

        Friend Sub New(ByVal reader As MySqlConnector.MySqlDataReader)
            MyBase.New(reader)
        End Sub
    End Class

End Namespace
