' Stores and fetches customer signature bytes, either through the INSERT_SIGNATURE and
' GET_SIGNATURE stored procedures or, for saving, as a new file. Callers set the application,
' logging and database properties and then call FuncInitComp, which builds the error handler and
' data-access object both operations depend on. Each operation picks a SqlClient or OLE DB
' connection from its own DBType argument, opens it through the data-access object and closes it
' in Finally. Saving reports failure as False, while fetching logs errors and raises them again.
Namespace TTSignature

Public Class TTSignature

    Enum udtStorageType
        Database = 1
        File = 2
    End Enum
    ''' <summary>
    ''' Underlying values are SQL = 0 and OLE = 1.
    ''' </summary>
    Enum udtDBType
        SQL
        OLE
    End Enum

    Dim P_strType As udtDBType
    Dim P_cnStr As String
    Dim P_strApp As String
    Dim P_strpath As String
    Dim P_blnlog As Boolean
    Dim P_StorageType As udtStorageType
    ''' <summary>
    ''' Recreated by each operation and set to Nothing in its Finally block.
    ''' </summary>
    Dim cnSQL As New SqlClient.SqlConnection
    Dim cnOLE As New OleDb.OleDbConnection


    Dim drSqlRead As SqlClient.SqlDataReader
    Dim droleRead As OleDb.OleDbDataReader

    ''' <summary>
    ''' Both are Nothing until FuncInitComp runs, so it must be called before either storage method.
    ''' </summary>
    Dim objErr As LORDETRA.FRW.TTErrorHandler.ErrorHandler
    Dim objDB As TTDataAccess.FRW.TTDataAccess.DataAccess

    ''' <summary>
    ''' Copied into the data-access object only when FuncInitComp runs; the storage methods choose
    ''' their connection from their own DBType argument instead.
    ''' </summary>
    Public Property propDBType() As udtDBType
        Get
            Return P_strType
        End Get
        Set(ByVal Value As udtDBType)
            P_strType = Value
        End Set
    End Property

    Public Property propAppPath() As String
        Get
            Return P_strpath
        End Get
        Set(ByVal Value As String)
            P_strpath = Value
        End Set
    End Property

    Public Property propAppName() As String
        Get
            Return P_strApp
        End Get
        Set(ByVal Value As String)
            P_strApp = Value
        End Set
    End Property
    Public Property propErrLog() As Boolean
        Get
            Return P_blnlog
        End Get
        Set(ByVal Value As Boolean)
            P_blnlog = Value
        End Set
    End Property
    Public Property propCnnString() As String
        Get
            Return P_cnStr
        End Get
        Set(ByVal value As String)
            P_cnStr = value
        End Set
    End Property

    ''' <summary>
    ''' Builds a fresh error handler and data-access object from the current property values, so
    ''' later property changes take effect only after calling it again.
    ''' </summary>
    Public Function FuncInitComp()
        Try
            objErr = New LORDETRA.FRW.TTErrorHandler.ErrorHandler
            objErr.PropAppName = P_strApp
            objErr.PropAppPath = P_strpath
            objErr.PropLogErrOpt = P_blnlog

            objDB = New TTDataAccess.FRW.TTDataAccess.DataAccess
            objDB.propDBType = P_strType
        Catch ex As Exception
            ' The handler formats the error; it is logged unless the description reads "Handled",
            ' then raised again with the same number.
            objErr.FuncErrDesc(ex, LORDETRA.FRW.TTErrorHandler.ErrorHandler.udtErrMsg.CustomisedErrMsg)
            If Not Err.Description = "Handled" Then objErr.FuncWriteErrLog(Err.Number, Err.Description, ex.StackTrace)
            Err.Raise(Err.Number)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Backed by the udtStorageType field; the text converts through the enum's integer values, so
    ''' numeric text such as "2" (File) is expected.
    ''' </summary>
    Public Property propStorageType() As String
        Get
            Return P_StorageType
        End Get
        Set(ByVal value As String)
            P_StorageType = value
        End Set
    End Property

    ''' <summary>
    ''' Database storage calls INSERT_SIGNATURE with CustID, AccID and the bytes, in that order.
    ''' File storage writes the bytes to FilePath. True only once the bytes are stored; any exception
    ''' returns False instead of being raised.
    ''' </summary>
    Public Function SendSignature(ByVal StorageType As udtStorageType, Optional ByVal CustID As String = "", _
                                  Optional ByVal AccID As String = "", Optional ByVal DBType As udtDBType = udtDBType.SQL, Optional ByVal File() As Byte = Nothing, Optional ByVal FilePath As String = "") As Boolean
        Dim colParam As Collection
        Dim fs As System.IO.FileStream

        Try
            ' The bytes go in as the third positional parameter; the collection is built even for
            ' file storage, where it is not used.
            colParam = New Collection
            colParam.Add(CustID)
            colParam.Add(AccID)
            colParam.Add(File)

            ' A connection that fails to open leaves the result at its default False.
            If StorageType = udtStorageType.Database Then
                If DBType = udtDBType.SQL Then
                    With objDB
                        cnSQL = New SqlClient.SqlConnection
                        If .FuncOpenConnection(P_cnStr, cnSQL) Then
                            .FuncExecuteSP(cnSQL, "INSERT_SIGNATURE", colParam, TTDataAccess.FRW.TTDataAccess.DataAccess.UdtCnnType.InsertCnn)
                            SendSignature = True
                        End If
                    End With
                ElseIf DBType = udtDBType.OLE Then
                    With objDB
                        cnOLE = New OleDb.OleDbConnection
                        If .FuncOpenConnection(P_cnStr, cnOLE) Then
                            .FuncExecuteSP(cnOLE, "INSERT_SIGNATURE", colParam, TTDataAccess.FRW.TTDataAccess.DataAccess.UdtCnnType.InsertCnn)
                            SendSignature = True
                        End If
                    End With
                End If

            ElseIf StorageType = udtStorageType.File Then

                ' CreateNew throws if the path already exists, and a Nothing byte array throws at
                ' Write; both land in the catch and return False.
                fs = New IO.FileStream(FilePath, IO.FileMode.CreateNew)
                fs.Write(File, 0, File.Length)
                fs.Close()
                SendSignature = True

            End If

            Return SendSignature
        Catch ex As Exception
            Return False
        Finally
            ' Closing the stream again after success is harmless. The connection field matching
            ' DBType is released even for file storage.
            If fs IsNot Nothing Then fs.Close()
            If DBType = udtDBType.SQL Then
                If cnSQL IsNot Nothing Then cnSQL.Close()
                cnSQL = Nothing
            Else
                If cnOLE IsNot Nothing Then cnOLE.Close()
                cnOLE = Nothing
            End If

        End Try

    End Function

    ''' <summary>
    ''' Returns the GET_SIGNATURE result for CustID and AccID; file storage and a connection that
    ''' fails to open both return an empty DataSet.
    ''' </summary>
    Public Function getSignature(ByVal StorageType As udtStorageType, ByVal CustID As String, _
                                 Optional ByVal AccID As String = "", Optional ByVal DBType As udtDBType = udtDBType.SQL) As DataSet

        Dim colParam As Collection
        Dim DSobj As DataSet
        Dim colresult As Collection

        Try
            colParam = New Collection
            colresult = New Collection
            DSobj = New DataSet
            colParam.Add(CustID)
            colParam.Add(AccID)

            If StorageType = udtStorageType.Database Then
                If DBType = udtDBType.SQL Then
                    With objDB
                        cnSQL = New SqlClient.SqlConnection
                        If .FuncOpenConnection(P_cnStr, cnSQL) Then
                            DSobj = .FuncSPRtnDS(cnSQL, "GET_SIGNATURE", colParam)
                        End If
                    End With
                ElseIf DBType = udtDBType.OLE Then
                    With objDB
                        cnOLE = New OleDb.OleDbConnection
                        If .FuncOpenConnection(P_cnStr, cnOLE) Then
                            DSobj = .FuncSPRtnDS(cnOLE, "GET_SIGNATURE", colParam)
                        End If
                    End With
                End If
            ElseIf StorageType = udtStorageType.File Then
            End If

            getSignature = DSobj
        Catch ex As Exception
            ' Same logging and re-raise sequence as FuncInitComp, so errors reach the caller
            ' rather than becoming an empty result.
            objErr.FuncErrDesc(ex, LORDETRA.FRW.TTErrorHandler.ErrorHandler.udtErrMsg.CustomisedErrMsg)
            If Not Err.Description = "Handled" Then objErr.FuncWriteErrLog(Err.Number, Err.Description, ex.StackTrace)
            Err.Raise(Err.Number)
            Exit Function
        Finally
            If DBType = udtDBType.SQL Then
                If cnSQL IsNot Nothing Then cnSQL.Close()
                cnSQL = Nothing
            Else
                If cnOLE IsNot Nothing Then cnOLE.Close()
                cnOLE = Nothing
            End If

        End Try
    End Function


End Class

End Namespace
