Imports MySqlConnector

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Helpers for the database tests: fresh keys and direct reads of MariaDB.</summary>
Public Module TestDb
    Public Function NewKey(Optional ByVal prefix As String = "T") As String
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 12)
    End Function

    ''' <summary>Runs SQL with values as parameters @p0, @p1, ... and gives the first column of the first row.</summary>
    Public Function Scalar(ByVal sql As String, ByVal ParamArray values As Object()) As Object
        Using cn As New MySqlConnection(New LORDETRA.FRW.CBS_Config.CBS_Config().GetCnStr())
            cn.Open()
            Using cmd As New MySqlCommand(sql, cn)
                For i As Integer = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, values(i))
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function
End Module
