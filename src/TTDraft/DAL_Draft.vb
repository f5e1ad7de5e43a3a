' Stores, updates, reads and deletes screen drafts through stored procedures, and reports each
' outcome back to the caller. Single-draft operations go through the DAComCon helper with parallel
' collections of parameter names and values. Date-range operations call FnInitComp first to learn
' the database kind and connection string. They then open either a SQL Server or an OLE DB
' connection through DataAccess, and close it in their Finally block. Keyed methods return a
' status array in which "-1" means success and "0" means failure.
Imports System.Data.Sql
Imports System.Data.SqlClient

Imports System.Data.OleDb
Imports System.Data
Imports TTDataAccess.FRW.TTDataAccess
Imports System.Linq

Imports LORDETRA.FRW.TTDeveloper.StrManip
Imports LORDETRA.FRW.CBS_Config

Namespace TTDraft

Public Class DAL_Draft

    Dim objDBsys As New LORDETRA.FRW.CBS_Config.CBS_Config()
    ''' <summary>
    ''' Left empty until FnInitComp runs; the date-range methods compare P_strType with 0 for
    ''' SqlClient and 1 for OleDb.
    ''' </summary>
    Private P_strType, P_cnStr As String
    Dim cnSQL As New System.Data.SqlClient.SqlConnection
    Dim cnOLE As New System.Data.OleDb.OleDbConnection
    Dim objdev As New StrManip
    Dim objDB As New DataAccess
    Dim objTxn As New DAComCon
    Dim drSqlRead As SqlDataReader
    Dim droleRead As OleDbDataReader
    Dim drSqlReaddel As SqlDataReader
    Dim droleReaddel As OleDbDataReader
    Dim DSobj As DataSet
    ''' <summary>
    ''' StrLclRet is a class field, so each keyed call returns the same array instance, and a later
    ''' call overwrites the result of an earlier one. Only elements 0 and 1 are filled.
    ''' </summary>
    Dim StrRet(2), StrLclRet(2) As String
    Dim intRet As Integer
    Dim colparam, colparamName As Collection
    Dim colResult() As Collection
    Dim colDisplay As New Collection
    Dim lngRows, lngCols, lngLoop As Long

    ''' <summary>
    ''' Reloads the database kind and connection string from CBS_Config. The date-range methods call
    ''' it on every use, so configuration changes are picked up without re-creating the object.
    ''' </summary>
    Public Function FnInitComp()
        Try
            P_strType = objDBsys.GetDBType
            P_cnStr = objDBsys.GetCnStr

        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

    Public Function FnInsertDraft(ByVal UniqID As String, ByVal ScrID As String, ByVal MainVal As String, ByVal StrOprBrID As String, ByVal StrDispFld As String, ByVal XmlStr As String, ByVal CreatedBy As String, ByVal CreatedDate As String) As String()
        Try
            ' Names and values are paired by position, so both collections must be added in the
            ' same order.
            colparamName = New Collection
            colparamName.Add("@p_ScrID")
            colparamName.Add("@p_MainVal")
            colparamName.Add("@p_OprBrID")
            colparamName.Add("@p_DispFld")
            colparamName.Add("@p_XmlStr")
            colparamName.Add("@p_CreatedBy")
            colparamName.Add("@p_CreatedDt")


            colparam = New Collection
            colparam.Add(ScrID)
            colparam.Add(MainVal)
            colparam.Add(StrOprBrID)
            colparam.Add(StrDispFld)
            colparam.Add(XmlStr)
            colparam.Add(CreatedBy)
            colparam.Add(CreatedDate)

            intRet = objTxn.FuncExecuteSP(UniqID, "SAM_sINSERTDRAFT", colparamName, colparam, DAComCon.UdtCnnType.TTCon)
            ' A return of zero from FuncExecuteSP is treated as failure, and any other count as
            ' success. For example, 1 yields {"-1", "Inserted Successfully"}.
            If intRet = 0 Then

                StrLclRet(0) = "0"
                StrLclRet(1) = "Insertion Failed"
            Else
                StrLclRet(0) = "-1"
                StrLclRet(1) = "Inserted Successfully"

            End If
            Return StrLclRet
        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function

    Public Function FnUpdateDraft(ByVal UniqID As String, ByVal Pk_ID As String, ByVal StrDispFlds As String, ByVal StrXml As String, ByVal CreatedBy As String, ByVal CreatedDate As String) As String()
        Try
            colparamName = New Collection
            colparamName.Add("@p_Pk_ID")
            colparamName.Add("@p_DispFlds")
            colparamName.Add("@p_XmlStr")
            colparamName.Add("@p_CreatedBy")
            colparamName.Add("@p_CreatedDt")


            colparam = New Collection
            colparam.Add(Pk_ID)
            colparam.Add(StrDispFlds)
            colparam.Add(StrXml)
            colparam.Add(CreatedBy)
            colparam.Add(CreatedDate)

            ' Uses the TTBacPost connection type, while the insert uses TTCon and the keyed delete
            ' uses TTCredit.
            intRet = objTxn.FuncExecuteSP(UniqID, "SAM_sUPDATEDRAFT", colparamName, colparam, DAComCon.UdtCnnType.TTBacPost)
            If intRet = 0 Then

                StrLclRet(0) = "0"
                StrLclRet(1) = "Updation Failed"
            Else
                StrLclRet(0) = "-1"
                StrLclRet(1) = "Updated Successfully"

            End If
            Return StrLclRet
        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function

    Public Function FnGetDraft(ByVal StrUnqID As String, ByVal PK_ID As String) As String()
        DSobj = New DataSet
        Dim Output(2) As String
        Try
            colparam = New Collection
            colparam.Add(PK_ID)

            colparamName = New Collection
            colparamName.Add("@p_PK_ID")

            DSobj = objTxn.FuncSPRtnDS(StrUnqID, "SAM_sGETDRAFT", colparamName, colparam)

            ' A dataset with at least one table counts as found, even if that table has no rows.
            ' When nothing is found, element 1 holds the literal text "Nothing" rather than a null
            ' value.
            If DSobj.Tables.Count > 0 Then
                Output(0) = "-1"
                Output(1) = objdev.FnDSToXML(DSobj)
            Else
                Output(0) = "0"
                Output(1) = "Nothing"

            End If
            Return Output

        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function

    Public Function FnGetDraftByDate(ByVal ScreenId As String, ByVal fromTimeStamp As String, ByVal toTimeStamp As String) As DataSet
        Dim p_coldraft As Collection
        Dim DSData As DataSet


        Try
            DSData = New DataSet
            p_coldraft = New Collection

            ' These values have no parameter names, so the stored procedure receives them by
            ' position: screen, then start, then end of the range.
            p_coldraft.Add(ScreenId)
            p_coldraft.Add(fromTimeStamp)
            p_coldraft.Add(toTimeStamp)

            FnInitComp()

            With objDB
                ' The string P_strType is converted to a number for this comparison. Any kind
                ' other than 0 or 1 skips the query and returns the empty DataSet created above.
                ' The same happens when the connection fails to open.
                If P_strType = 0 Then
                    cnSQL = New SqlConnection()
                    If .FuncOpenConnection(P_cnStr, cnSQL) Then
                        DSData = .FuncSPRtnDS(cnSQL, "GetDraftByDate", p_coldraft)
                    End If
                ElseIf P_strType = 1 Then
                    cnOLE = New OleDbConnection()
                    If .FuncOpenConnection(P_cnStr, cnOLE) Then
                        DSData = .FuncSPRtnDS(cnOLE, "GetDraftByDate", p_coldraft)
                    End If
                End If
            End With
            Return DSData

        Catch ex As Exception
            Throw

        Finally
            ' Closes only the connection that matches the configured kind, then releases the
            ' field. The next call creates a fresh connection object.
            DSobj = Nothing
            If P_strType = 0 Then
                cnSQL.Close()
                cnSQL = Nothing
            ElseIf P_strType = 1 Then

                cnOLE.Close()
                cnOLE = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Deletes every draft of a screen within the given time range. It returns True whenever no
    ''' exception is raised, even when the connection did not open and nothing ran.
    ''' </summary>
    Public Function FnDeleteDraft(ByVal ScreenId As String, ByVal fromTimeStamp As String, ByVal toTimeStamp As String) As Boolean
        Dim p_coldraft As Collection

        Try
            p_coldraft = New Collection

            p_coldraft.Add(ScreenId)
            p_coldraft.Add(fromTimeStamp)
            p_coldraft.Add(toTimeStamp)

            FnInitComp()

            If P_strType = 0 Then
                cnSQL = New SqlConnection
                If objDB.FuncOpenConnection(P_cnStr, cnSQL) Then
                    objDB.FuncExecuteSP(cnSQL, "sDeleteDraft", p_coldraft, DataAccess.UdtCnnType.SqlCon)
                End If
            ElseIf P_strType = 1 Then
                cnOLE = New OleDbConnection
                If objDB.FuncOpenConnection(P_cnStr, cnOLE) Then
                    objDB.FuncExecuteSP(cnOLE, "sDeleteDraft", p_coldraft, DataAccess.UdtCnnType.SqlCon)
                End If
            End If

            Return True

        Catch ex As Exception
            Throw
        Finally
            ' Same cleanup as the date-range read. A connection of the other kind stays open if it
            ' was never used.
            If P_strType = 0 Then
                cnSQL.Close()
                cnSQL = Nothing
            ElseIf P_strType = 1 Then
                cnOLE.Close()
                cnOLE = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Overload that deletes one draft by its key through DAComCon, instead of by screen and time
    ''' range.
    ''' </summary>
    Public Function FnDeleteDraft(ByVal StrUnqID As String, ByVal PK_ID As String) As String()
        Try
            colparam = New Collection
            colparamName = New Collection
            colparamName.Add("@p_pkID")


            colparam.Add(PK_ID)
            intRet = objTxn.FuncExecuteSP(StrUnqID, "SAM_sDELETEDRAFT", colparamName, colparam, DAComCon.UdtCnnType.TTCredit)
            ' Follows the same status convention as insert and update, where zero affected means
            ' "0".
            If intRet = 0 Then

                StrLclRet(0) = "0"
                StrLclRet(1) = "Deletion Failed"
            Else
                StrLclRet(0) = "-1"
                StrLclRet(1) = "Deledted Successfully"

            End If
            Return StrLclRet

        Catch ex As Exception

            Throw
        Finally

        End Try
    End Function


End Class

End Namespace
