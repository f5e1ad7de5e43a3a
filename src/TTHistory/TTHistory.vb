' Records and reads change history for table rows through stored procedures. Inserting first
' fetches the current row as a dataset, serializes it to XML, and passes that with the table name,
' user, operation tag, date and link ID to the insert procedure, returning status, message and new
' key as strings. Key lookup, history lookup and history deletion open a SQL or OLE DB connection
' chosen by the configured type and close it in Finally. They rely on FuncInitComp to have loaded
' that type and connection string.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Data.DataSet

Namespace TTHistory

Public Class TTHistory
    Dim objDBsys As New CBS_Config.CBS_Config
    Dim objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objsys As New TTDeveloper.StrManip
    ''' <summary>
    ''' Filled by FuncInitComp; the value 0 selects SqlClient and 1 selects OLE DB in every method
    ''' below.
    ''' </summary>
    Dim P_strType As String
    Dim P_cnStr As String
    ''' <summary>
    ''' Each method recreates the connection it uses and sets it to Nothing in Finally, so no
    ''' connection is kept between calls.
    ''' </summary>
    Dim cnSQL As New SqlConnection
    Dim cnOLE As New OleDbConnection
    Dim objDB As New TTDataAccess.FRW.TTDataAccess.DataAccess
    ''' <summary>
    ''' Shared with FnGetXMLstr, which overwrites both; names and values pair up by position.
    ''' </summary>
    Private colparam As Collection
    Private colparamname As Collection
    Private drSqlRead As SqlDataReader
    Private droleRead As OleDbDataReader
    Private drSqlReaddel As SqlDataReader
    Private droleReaddel As OleDbDataReader
    Private DSobj As DataSet
    Private colResult() As Collection
    Dim colDisplay As New Collection

    Private lngRows, lngCols, lngLoop As Long

    Public Function FuncInitComp()
        Try
            P_strType = objDBsys.GetDBType
            P_cnStr = objDBsys.GetCnStr
        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function


    ''' <summary>
    ''' Status is "-1" on success or "0" on failure. For example, a returned first row whose first
    ''' column is 57 gives {"-1", "Inserted Successfully", "57"}.
    ''' </summary>
    Public Function FnInsertHistory(ByVal strUnqID As String, ByVal pkid As String, ByVal tblname As String, ByVal Mainval As String, ByVal UserID As String, ByVal OprnTag As String, ByVal Logdate As String, Optional ByVal LnkID As String = "") As String()
        Dim ds As New DataSet
        Dim arrStr(2) As String ' (0)-Status,(1)-Message,(2)-PKVal
        Dim strXmlstr As String
        Try
            ' Must come before the parameter collections are built, because FnGetXMLstr replaces
            ' the shared colparamname and colparam fields.
            strXmlstr = FnGetXMLstr(strUnqID, tblname, pkid)
            ' The text "Nothing" is FnGetXMLstr's sentinel for no returned table; the key slot is
            ' left unset here.
            If strXmlstr = "Nothing" Then
                arrStr(0) = "0"
                arrStr(1) = "Insertion Failed"
            Else
                ' Seven names matched by position to the seven values below.
                colparamname = New Collection
                colparamname.Add("@P_TBLNAME")
                colparamname.Add("@P_MAINVAL")
                colparamname.Add("@P_USERID")
                colparamname.Add("@P_OPRTNTAG")
                colparamname.Add("@P_LOGDT")
                colparamname.Add("@P_XMLSTR")
                colparamname.Add("@P_LNKID")

                colparam = New Collection
                colparam.Add(tblname)
                colparam.Add(Mainval)
                colparam.Add(UserID)
                colparam.Add(OprnTag)
                colparam.Add(Logdate)
                colparam.Add(strXmlstr)
                colparam.Add(LnkID)

                ds = objTxn.FuncSPRtnDS(strUnqID, "SAM_SINSERTHIST", colparamname, colparam)
                ' A result table with at least one row counts as success; otherwise the result is
                ' failure with an empty key.
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        arrStr(0) = "-1"
                        arrStr(1) = "Inserted Successfully"
                        ' The first column of the first row is taken as the new key.
                        arrStr(2) = ds.Tables(0).Rows(0).Item(0)
                    Else
                        arrStr(0) = "0"
                        arrStr(1) = "Insertion Failed"
                        arrStr(2) = ""
                    End If
                Else
                    arrStr(0) = "0"
                    arrStr(1) = "Insertion Failed"
                    arrStr(2) = ""
                End If
            End If
            Return arrStr
        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Runs SAM_STBLTOXML for the table and key, then serializes the result, or returns the text
    ''' "Nothing" when no table comes back.
    ''' </summary>
    Private Function FnGetXMLstr(ByVal strUnqID As String, ByVal tblname As String, ByVal pkid As String) As String
        Try
            DSobj = New DataSet
            colparamname = New Collection
            colparamname.Add("@P_TBLNAME")
            colparamname.Add("@P_PKID")

            colparam = New Collection
            colparam.Add(tblname)
            colparam.Add(pkid)

            DSobj = objTxn.FuncSPRtnDS(strUnqID, "SAM_STBLTOXML", colparamname, colparam)
            If DSobj.Tables.Count > 0 Then
                ' Set before serialization so the snapshot carries the caller's table name and a
                ' DETAIL dataset name.
                DSobj.Tables(0).TableName = tblname
                DSobj.DataSetName = "DETAIL"
                FnGetXMLstr = objsys.FnDSToXML(DSobj)
            Else
                FnGetXMLstr = "Nothing"
                Exit Try
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Passes screen ID, table name and main value positionally to sGetPKID; a failed open or a
    ''' type other than 0 or 1 returns an empty DataSet.
    ''' </summary>
    Public Function FnGetPKID(ByVal ScrID As String, ByVal tblName As String, ByVal MainVal As String) As DataSet
        Dim ds As New DataSet
        Dim colParam As Collection
        Try
            colParam = New Collection
            colParam.Add(ScrID)
            colParam.Add(tblName)
            colParam.Add(MainVal)
            FuncInitComp()

            With objDB
                Select Case P_strType
                    Case 0
                        cnSQL = New SqlConnection
                        If .FuncOpenConnection(P_cnStr, cnSQL) Then
                            ds = .FuncSPRtnDS(cnSQL, "sGetPKID", colParam)
                        End If
                    Case 1
                        cnOLE = New OleDbConnection
                        If .FuncOpenConnection(P_cnStr, cnOLE) Then
                            ds = .FuncSPRtnDS(cnOLE, "sGetPKID", colParam)
                        End If
                End Select
            End With
            Return ds
        Catch ex As Exception
            Throw
        Finally
            ' Closes the connection the type selected, on success and on error alike.
            Select Case P_strType
                Case 0
                    cnSQL.Close()
                    cnSQL = Nothing
                Case 1
                    cnOLE.Close()
                    cnOLE = Nothing
            End Select
        End Try

    End Function

    ''' <summary>
    ''' Gives "-1" with the whole dataset as XML, or "0" with the text "Nothing" when no table
    ''' returns; the third slot stays unset.
    ''' </summary>
    Public Function FnGetHistory(ByVal Pk_ID As String) As String()
        Dim ds As New DataSet
        Dim colParam As Collection
        Dim arrStr(2) As String ' (0)-Status,(1)-Message
        Try
            colParam = New Collection
            colParam.Add(Pk_ID)
            FuncInitComp()

            With objDB
                Select Case P_strType
                    Case 0
                        cnSQL = New SqlConnection
                        If .FuncOpenConnection(P_cnStr, cnSQL) Then
                            ds = .FuncSPRtnDS(cnSQL, "SAM_SGETHIST", colParam)
                        End If
                    Case 1
                        cnOLE = New OleDbConnection
                        If .FuncOpenConnection(P_cnStr, cnOLE) Then
                            ds = .FuncSPRtnDS(cnOLE, "SAM_SGETHIST", colParam)
                        End If
                End Select
            End With
            If ds.Tables.Count > 0 Then
                arrStr(0) = "-1"
                arrStr(1) = objsys.FnDSToXML(ds)
            Else
                arrStr(0) = "0"
                arrStr(1) = "Nothing"
            End If
            Return arrStr
        Catch ex As Exception
            Throw
        Finally
            Select Case P_strType
                Case 0
                    cnSQL.Close()
                    cnSQL = Nothing
                Case 1
                    cnOLE.Close()
                    cnOLE = Nothing
            End Select
        End Try

    End Function

    ''' <summary>
    ''' Does not call FuncInitComp, so an earlier call must have loaded the type and connection
    ''' string. Returns True whenever no exception occurs, even if the connection did not open.
    ''' </summary>
    Public Function FuncDeleteHistory(ByVal ScreenId As String, ByVal fromTimeStamp As String, ByVal toTimeStamp As String) As Boolean
        Dim colParam As Collection

        Try
            colParam = New Collection
            colParam.Add(ScreenId)
            colParam.Add(fromTimeStamp)
            colParam.Add(toTimeStamp)

            If P_strType = 0 Then
                cnSQL = New SqlConnection
                If objDB.FuncOpenConnection(P_cnStr, cnSQL) Then
                    objDB.FuncExecuteSP(cnSQL, "DeleteHistory", colParam, TTDataAccess.FRW.TTDataAccess.DataAccess.UdtCnnType.DeleteCnn)
                End If
            ElseIf P_strType = 1 Then
                cnOLE = New OleDbConnection
                If objDB.FuncOpenConnection(P_cnStr, cnOLE) Then
                    objDB.FuncExecuteSP(cnOLE, "DeleteHistory", colParam, TTDataAccess.FRW.TTDataAccess.DataAccess.UdtCnnType.DeleteCnn)
                End If
            End If
            Return True
        Catch ex As Exception
            Throw
        Finally
            If P_strType = 0 Then
                cnSQL.Close()
                cnSQL = Nothing
            Else
                cnOLE.Close()
                cnOLE = Nothing
            End If

        End Try

    End Function

End Class

End Namespace
