Namespace CBS_Config

    ''' <summary>
    ''' The database type ("0" SQL Server path, "1" OLE DB path) and the connection string, read
    ''' from the settings file.
    ''' </summary>
    Public Class CBS_Config
        Private objConfig As New TTConfig.clsConfiguration

        Public Function GetDBType() As String
            Return objConfig.FnGetConfigDet("DBType")
        End Function

        Public Function GetCnStr() As String
            Return objConfig.FnGetConfigDet("ConnectionString")
        End Function
    End Class

End Namespace
