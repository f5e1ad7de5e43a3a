Option Explicit On
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports TTDataAccess.FRW.TTDataAccess.DataAccess
Imports TTDataAccess.FRW.TTDataAccess.DAComCon


Imports LORDETRA.FRW.TTDeveloper
Imports LORDETRA.FRW.CBS_Config
Imports LORDETRA.FRW.TTXMLMessage


Namespace TTUnAuthorized
''' <summary>
''' Wraps stored procedures that manage records awaiting authorization. Each public method packs its
''' arguments into a collection of parameter names and a collection of values, hands both to the
''' DAComCon instance along with the caller's unique ID, and reduces the outcome to a small string
''' array. Element 0 of that array is a status code, and element 1 is a message or an XML dump of
''' the returned DataSet. The TXN variants first unpack a single-row XML payload, and every method
''' rethrows exceptions unchanged, so callers see database and parsing errors directly.
''' </summary>
Public Class TTUnAuthorized

    ''' <summary>
    ''' Set only by FuncInitComp from the configuration object; no method in this class reads it or
    ''' P_cnStr afterwards.
    ''' </summary>
    Private P_strType As String
    Private P_cnStr As String
    Dim cnSQL As New SqlConnection
    Dim cnOLE As New OleDbConnection

    ''' <summary>
    ''' objdev and objTDll are both StrManip instances, used here only to convert XML into a DataSet
    ''' and a DataSet back into XML.
    ''' </summary>
    Dim objdev As New StrManip
    Dim objDB As New TTDataAccess.FRW.TTDataAccess.DataAccess
    Dim objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objDBsys As New CBS_Config.CBS_Config
    Dim objTDll As New StrManip
    Dim objxml As New clsXMLMessage
    ''' <summary>
    ''' An upper bound of 2 gives three elements (0 to 2). StrLclRet is class-level, so methods that
    ''' do not ReDim it write into the same array and return it. A later call on this instance can
    ''' therefore rewrite an array a caller is still holding, and an element the new call leaves
    ''' untouched keeps the previous call's value.
    ''' </summary>
    Dim StrRet(2), StrLclRet(2) As String
    ''' <summary>
    ''' Rebuilt at the start of every call, so each stored procedure sees only its own parameters.
    ''' Because they are fields, two calls running on one instance at the same time would share
    ''' them.
    ''' </summary>
    Dim colparam, colparamName As Collection
    ''' <summary>
    ''' dsobj holds whichever DataSet the most recent call parsed or received; in the TXN methods it
    ''' is first the parsed input and then the procedure result.
    ''' </summary>
    Dim dsobj, dsDal As DataSet
    Dim intRet As Integer
    Dim drSqlRead, drSqlReaddel As SqlDataReader
    Dim droleRead, droleReaddel As OleDbDataReader
    ''' <summary>
    ''' Reads the database type and connection string from CBS_Config into the private fields. It
    ''' returns no value, and any configuration error is rethrown to the caller.
    ''' </summary>
    Public Function FuncInitComp()
        Try
            Me.P_strType = objDBsys.GetDBType
            Me.P_cnStr = objDBsys.GetCnStr
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Queues a record for authorization through SAM_sINSERTUNAUTH. The result uses "-1" for
    ''' success and "0" for failure, and any non-zero row count from FuncExecuteSP counts as
    ''' success, including a negative one.
    ''' </summary>
    Public Function FnInsertUnAuth(ByVal StrUniqID As String, ByVal ScrID As String, ByVal Mainval As String, ByVal OprBrID As String, ByVal LstDipFlds As String, ByVal CrtdBy As String, ByVal CrtdDt As String, ByVal Xmlstr As String) As String()
        Try
            ' Names and values are added in matching order, so the nth name goes with the nth
            ' value; keep both lists aligned when adding a parameter.
            colparamName = New Collection()
            colparamName.Add("@p_ScrID")
            colparamName.Add("@p_MainVal")
            colparamName.Add("@p_OprBrID")
            colparamName.Add("@p_LstDispFlds")
            colparamName.Add("@p_CrtdBy")
            colparamName.Add("@p_CrtdDt")
            colparamName.Add("@p_xmlstr")
            colparam = New Collection()
            colparam.Add(ScrID)
            colparam.Add(Mainval)
            colparam.Add(OprBrID)
            colparam.Add(LstDipFlds)
            colparam.Add(CrtdBy)
            colparam.Add(CrtdDt)
            colparam.Add(Xmlstr)
            intRet = objTxn.FuncExecuteSP(StrUniqID, "SAM_sINSERTUNAUTH", colparamName, colparam, 1)
            If (intRet = 0) Then
                StrLclRet(0) = "0"
                StrLclRet(1) = "Insertion Failed"
                Return StrLclRet
            Else
                StrLclRet(0) = "-1"
                StrLclRet(1) = "Inserted Successfully"
                Return StrLclRet
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Same pattern as the insert, but against SAM_sUPDTUNAUTHORIZED with modifier fields. Zero
    ''' gives "0" with "Updation Failed", and any other count gives "-1".
    ''' </summary>
    Public Function FnUpdateUnAuth(ByVal StrUniqID As String, ByVal ScrID As String, ByVal mainval As String, ByVal OprBrID As String, ByVal LstDipFlds As String, ByVal xmlstr As String, ByVal ModfdBy As String, ByVal ModfdDt As String) As String()
        Try
            colparamName = New Collection()
            colparamName.Add("@p_ScrID")
            colparamName.Add("@p_MainVal")
            colparamName.Add("@p_OprBrID")
            colparamName.Add("@p_LstDispFlds")
            colparamName.Add("@p_xmlstr")
            colparamName.Add("@p_LstModBy")
            colparamName.Add("@p_LstModDt")
            colparam = New Collection()
            colparam.Add(ScrID)
            colparam.Add(mainval)
            colparam.Add(OprBrID)
            colparam.Add(LstDipFlds)
            colparam.Add(xmlstr)
            colparam.Add(ModfdBy)
            colparam.Add(ModfdDt)
            intRet = objTxn.FuncExecuteSP(StrUniqID, "SAM_sUPDTUNAUTHORIZED", colparamName, colparam, 2)

            If (intRet = 0) Then
                StrLclRet(0) = "0"
                StrLclRet(1) = "Updation Failed"
                Return StrLclRet
            Else

                StrLclRet(0) = "-1"
                StrLclRet(1) = "Updated Successfully"
                Return StrLclRet
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Runs SAM_sAPPROVE and maps the MSG value in its first result row to a code. Codes "1" and
    ''' "4" also return the result rows as XML, codes "2", "3" and "5" return only the code, and
    ''' anything else becomes "0".
    ''' </summary>
    Public Function FnApprove(ByVal StrUniqID As String, ByVal ScrID As String, ByVal MainVal As String, ByVal StrOprBrID As String, ByVal ApprvdBy As String, ByVal ApprvdDt As String) As String()
        Try
            ' ReDim replaces the shared array with a fresh one, so for the codes that set only
            ' element 0, element 1 is Nothing rather than left over from an earlier call.
            ReDim StrLclRet(2)
            Dim strRet As String
            dsobj = New DataSet
            colparamName = New Collection()
            colparamName.Add("@p_ScrID")
            colparamName.Add("@p_MainVal")
            colparamName.Add("@p_OprBrID")
            colparamName.Add("@p_ApprvdBy")
            colparamName.Add("@p_ApprvdDt")
            colparam = New Collection()
            colparam.Add(ScrID)
            colparam.Add(MainVal)
            colparam.Add(StrOprBrID)
            colparam.Add(ApprvdBy)
            colparam.Add(ApprvdDt)
            dsobj = objTxn.FuncSPRtnDS(StrUniqID, "SAM_sAPPROVE", colparamName, colparam)

            ' Requires at least one table with one row containing an MSG column; an empty result
            ' throws on Rows(0), and a DBNull MSG fails the conversion to String, and either error
            ' is rethrown.
            strRet = dsobj.Tables(0).Rows(0)("MSG")
            If strRet = "1" Then
                ' Dropping MSG keeps the status out of the XML, and the rename sets the root
                ' element name that FnDSToXML writes.
                dsobj.Tables(0).Columns.Remove("MSG")
                dsobj.DataSetName = "DATASET"
                StrLclRet(0) = "1"
                StrLclRet(1) = objdev.FnDSToXML(dsobj)
            ElseIf strRet = "2" Then
                StrLclRet(0) = "2"
            ElseIf strRet = "3" Then
                StrLclRet(0) = "3"
            ElseIf strRet = "4" Then
                dsobj.Tables(0).Columns.Remove("MSG")
                dsobj.DataSetName = "DATASET"
                StrLclRet(0) = "4"
                StrLclRet(1) = objdev.FnDSToXML(dsobj)
            ElseIf strRet = "5" Then
                StrLclRet(0) = "5"
            Else
                StrLclRet(0) = "0"
            End If
            Return StrLclRet
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Removes a pending record via SAM_sDELETEUNAUTH. Any non-zero count is reported as "-1"
    ''' success; zero gives "0".
    ''' </summary>
    Public Function FnDeleteUnAuth(ByVal StrUniqID As String, ByVal ScrID As String, ByVal mainval As String, ByVal StrOprBrID As String) As String()
        Try
            colparamName = New Collection()
            colparamName.Add("@p_ScrID")
            colparamName.Add("@p_MainVal")
            colparamName.Add("@p_OprBrID")

            colparam = New Collection()
            colparam.Add(ScrID)
            colparam.Add(mainval)
            colparam.Add(StrOprBrID)
            intRet = objTxn.FuncExecuteSP(StrUniqID, "SAM_sDELETEUNAUTH", colparamName, colparam, 3)
            If (intRet = 0) Then
                StrLclRet(0) = "0"
                StrLclRet(1) = "Deletion Failed"
                Return StrLclRet

            Else

                StrLclRet(0) = "-1"
                StrLclRet(1) = "Deleted Successfully"
                Return StrLclRet
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Fetches a pending record by its key. Only the first cell of the first table is tested: "0"
    ''' means nothing was found, and any other value returns "-1" with the whole DataSet as XML.
    ''' </summary>
    Public Function FnGETUnAuth(ByVal StrUnqID As String, ByVal Pk_ID As String) As String()
        dsobj = New DataSet
        Dim ErrStatus As String
        Dim ArgsArray(2) As String
        Try
            colparam = New Collection
            colparam.Add(Pk_ID)
            colparamName = New Collection
            colparamName.Add("@p_PkID")

            dsobj = objTxn.FuncSPRtnDS(StrUnqID, "SAM_sGETUNAUTHRZD", colparamName, colparam)
            ' This throws if the procedure returns no rows, so an empty result surfaces as an
            ' exception rather than as code "0".
            ErrStatus = dsobj.Tables(0).Rows(0)(0)
            If ErrStatus <> "0" Then
                ArgsArray(0) = "-1"
                ' The status column is not removed here, so it appears in the XML together with
                ' the data.
                ArgsArray(1) = objdev.FnDSToXML(dsobj)
            Else
                ArgsArray(0) = "0"
                ' The literal text "Nothing" is returned, not a null reference; callers must
                ' compare against that string.
                ArgsArray(1) = "Nothing"
            End If
            Return ArgsArray
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Looks up a pending record by screen, main value and branch. The first cell "6" yields "6",
    ''' "0" yields "0", and anything else yields "-1" with the result as XML; for "6" and "0",
    ''' element 1 is left as Nothing.
    ''' </summary>
    Public Function FnFetchFrmUnAuth(ByVal StrUnqID As String, ByVal ScrID As String, ByVal MainVal As String, ByVal StrOprBrID As String) As String()
        dsobj = New DataSet
        Dim ErrStatus As String
        Dim ArgsArray(2) As String
        Try
            colparam = New Collection
            colparam.Add(ScrID)
            colparam.Add(MainVal)
            colparam.Add(StrOprBrID)
            colparamName = New Collection
            colparamName.Add("@p_ScrID")
            colparamName.Add("@p_MainVal")
            colparamName.Add("@p_OprBrID")
            dsobj = objTxn.FuncSPRtnDS(StrUnqID, "SAM_sFETCHFRMUNAUTH", colparamName, colparam)
            ErrStatus = dsobj.Tables(0).Rows(0)(0)
            If ErrStatus = "6" Then
                ArgsArray(0) = "6"
            ElseIf ErrStatus = "0" Then
                ArgsArray(0) = "0"
            Else
                ArgsArray(0) = "-1"
                ArgsArray(1) = objdev.FnDSToXML(dsobj)
            End If
            Return ArgsArray
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Rejects through SAM_sREJECT. A count of 0 gives "0" and a count of 1 or more gives "-1",
    ''' while a negative count matches neither branch and returns the shared array unchanged from
    ''' the previous call.
    ''' </summary>
    Public Function FnReject(ByVal StrUniqID As String, ByVal ScrID As String, ByVal Mainval As String, ByVal StrOprBrID As String) As String()
        Try
            colparamName = New Collection()
            colparamName.Add("@p_ScrID")
            colparamName.Add("@p_MainVal")
            colparamName.Add("@p_OprBrID")

            colparam = New Collection()
            colparam.Add(ScrID)
            colparam.Add(Mainval)
            colparam.Add(StrOprBrID)
            intRet = objTxn.FuncExecuteSP(StrUniqID, "SAM_sREJECT", colparamName, colparam, 2)
            If (intRet = 0) Then
                StrLclRet(0) = "0"
                StrLclRet(1) = "Updation Failed"
            ElseIf (intRet >= 1) Then
                StrLclRet(0) = "-1"
                StrLclRet(1) = "Updated Successfully"
            End If
            Return StrLclRet
        Catch ex As Exception
            Throw
        End Try
    End Function
#Region "430 Function Insert LstSelFld in Validate"
    ''' <summary>
    ''' Takes a one-row XML payload, expands its pipe-separated OprtnID list into an XML fragment,
    ''' and passes that fragment with nine other first-row columns to SAM_sINSERTUNAUTHTXN. The
    ''' payload must contain every column read below, or the row lookup throws.
    ''' </summary>
    Public Function FnInsertUnauthTxn(ByVal StrUniqID As String, ByVal StrVal As String) As String()

        Try
            Dim StrXmlstring, StrXml As String
            Dim i As Integer

            Dim ds As New DataSet
            colparamName = New Collection()
            ' Only the first row of the first table is used; any further rows in the payload are
            ' ignored.
            ds = objdev.FnXMLToDS(StrVal, "")
            Dim StrOprID As String = ds.Tables(0).Rows(0).Item("OprtnID")
            ' For example, "A1|B2" splits into two IDs, while an empty OprtnID gives one empty
            ' element and so one empty OprtnID entry.
            Dim values() As String = StrOprID.Split("|")

            For i = 0 To values.Length - 1
                ' StrXmlstring starts as Nothing, which concatenation treats as empty. For "A1|B2"
                ' the loop yields two OprXML elements, which are then wrapped as
                ' <NewDataSet><OprXML><OprtnID>A1</OprtnID></OprXML><OprXML><OprtnID>B2</OprtnID></OprXML></NewDataSet>.
                StrXmlstring = StrXmlstring & "<OprXML><OprtnID>" & values(i) & "</OprtnID></OprXML>"
            Next i
            StrXml = "<NewDataSet>" & StrXmlstring & "</NewDataSet>"

            colparamName.Add("@p_ScrID")
            colparamName.Add("@p_OprtnID")
            colparamName.Add("@p_SetlmntID")
            colparamName.Add("@p_BrID")
            colparamName.Add("@p_UIMapID")
            colparamName.Add("@p_InsgrpID")
            colparamName.Add("@p_BusnDT")
            colparamName.Add("@p_TxnSrc")
            colparamName.Add("@p_CrtdBy")
            colparamName.Add("@p_CrtdDt")

            colparam = New Collection()
            colparam.Add(ds.Tables(0).Rows(0).Item("ScrID"))
            ' @p_OprtnID receives the built XML fragment, not the raw pipe-separated string.
            colparam.Add(StrXml)
            colparam.Add(ds.Tables(0).Rows(0).Item("SetlmntID"))
            colparam.Add(ds.Tables(0).Rows(0).Item("BrID"))
            colparam.Add(ds.Tables(0).Rows(0).Item("UIMapID"))
            colparam.Add(ds.Tables(0).Rows(0).Item("InsgrpID"))
            colparam.Add(ds.Tables(0).Rows(0).Item("BusnDT"))
            colparam.Add(ds.Tables(0).Rows(0).Item("TxnSrc"))
            colparam.Add(ds.Tables(0).Rows(0).Item("CrtdBy"))
            colparam.Add(ds.Tables(0).Rows(0).Item("CrtdDt"))

            intRet = objTxn.FuncExecuteSP(StrUniqID, "SAM_sINSERTUNAUTHTXN", colparamName, colparam, 1)
            If (intRet = 0) Then
                StrLclRet(0) = "0"
                StrLclRet(1) = "Insertion Failed"
            ElseIf (intRet >= 1) Then
                StrLclRet(0) = "-1"
                StrLclRet(1) = "Inserted Successfully"
            End If
            Return StrLclRet
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
#Region "400 Function Reject(by Deleting UnAuthorized Records)"
    ''' <summary>
    ''' Builds the same OprtnID fragment as the insert and calls SAM_sREJECTTXN with six first-row
    ''' fields. It maps the count exactly as FnReject does, including leaving the shared array
    ''' untouched on a negative count.
    ''' </summary>
    Public Function FnRejectTXN(ByVal StrUniqID As String, ByVal StrVal As String) As String()
        Try
            Dim StrXmlstring, StrXml As String
            Dim i As Integer

            dsobj = New DataSet
            dsobj = objdev.FnXMLToDS(StrVal, "")
            Dim StrOprID As String = dsobj.Tables(0).Rows(0).Item("OprtnID")
            Dim values() As String = StrOprID.Split("|")

            For i = 0 To values.Length - 1
                StrXmlstring = StrXmlstring & "<OprXML><OprtnID>" & values(i) & "</OprtnID></OprXML>"
            Next i
            StrXml = "<NewDataSet>" & StrXmlstring & "</NewDataSet>"

            colparamName = New Collection()
            colparamName.Add("@p_ScrID")
            colparamName.Add("@p_OprtnID")
            colparamName.Add("@p_SetlmntID")
            colparamName.Add("@p_BrID")
            colparamName.Add("@p_UIMapID")
            colparamName.Add("@p_InsgrpID")

            colparam = New Collection()
            colparam.Add(dsobj.Tables(0).Rows(0)("ScrID"))
            colparam.Add(StrXml)
            colparam.Add(dsobj.Tables(0).Rows(0)("SetlmntID"))
            colparam.Add(dsobj.Tables(0).Rows(0)("BrID"))
            colparam.Add(dsobj.Tables(0).Rows(0)("UIMapID"))
            colparam.Add(dsobj.Tables(0).Rows(0)("InsgrpID"))
            intRet = objTxn.FuncExecuteSP(StrUniqID, "SAM_sREJECTTXN", colparamName, colparam, 2)
            If (intRet = 0) Then
                StrLclRet(0) = "0"
                StrLclRet(1) = "Updation Failed"
            ElseIf (intRet >= 1) Then
                StrLclRet(0) = "-1"
                StrLclRet(1) = "Updated Successfully"
            End If

            Return StrLclRet
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Approves a batch of operations: it expands OprtnID into XML, calls SAM_sAPPROVETXN, and maps
    ''' the MSG value in the first result row to the same codes, XML output and ReDim behaviour as
    ''' FnApprove.
    ''' </summary>
    Public Function FnApproveTXN(ByVal StrUniqID As String, ByVal StrVal As String) As String()
        Try
            ReDim StrLclRet(2)
            Dim StrXmlstring, StrXml As String
            Dim strRet As String
            Dim i As Integer

            dsobj = New DataSet
            dsobj = objdev.FnXMLToDS(StrVal, "")
            Dim StrOprID As String = dsobj.Tables(0).Rows(0).Item("OprtnID")
            Dim values() As String = StrOprID.Split("|")

            For i = 0 To values.Length - 1
                StrXmlstring = StrXmlstring & "<OprXML><OprtnID>" & values(i) & "</OprtnID></OprXML>"
            Next i
            StrXml = "<NewDataSet>" & StrXmlstring & "</NewDataSet>"

            colparamName = New Collection()
            colparamName.Add("@p_ScrID")
            colparamName.Add("@p_OprtnID")
            colparamName.Add("@p_SetlmntID")
            colparamName.Add("@p_BrID")
            colparamName.Add("@p_UIMapID")
            colparamName.Add("@p_InsgrpID")
            colparamName.Add("@p_ApprvdBy")
            colparamName.Add("@p_ApprvdDt")

            colparam = New Collection()
            colparam.Add(dsobj.Tables(0).Rows(0)("ScrID"))
            colparam.Add(StrXml)
            colparam.Add(dsobj.Tables(0).Rows(0)("SetlmntID"))
            colparam.Add(dsobj.Tables(0).Rows(0)("BrID"))
            colparam.Add(dsobj.Tables(0).Rows(0)("UIMapID"))
            colparam.Add(dsobj.Tables(0).Rows(0)("InsgrpID"))
            ' The payload's CrtdBy and CrtdDt columns supply the @p_ApprvdBy and @p_ApprvdDt
            ' values; the payload has no separate approver columns.
            colparam.Add(dsobj.Tables(0).Rows(0)("CrtdBy"))
            colparam.Add(dsobj.Tables(0).Rows(0)("CrtdDt"))
            ' dsobj is reassigned from the parsed input to the procedure result, so the input
            ' payload is no longer reachable after this line.
            dsobj = objTxn.FuncSPRtnDS(StrUniqID, "SAM_sAPPROVETXN", colparamName, colparam)

            strRet = dsobj.Tables(0).Rows(0)("MSG")
            If strRet = "1" Then
                dsobj.Tables(0).Columns.Remove("MSG")
                dsobj.DataSetName = "DATASET"
                StrLclRet(0) = "1"
                StrLclRet(1) = objdev.FnDSToXML(dsobj)
            ElseIf strRet = "2" Then
                StrLclRet(0) = "2"
            ElseIf strRet = "3" Then
                StrLclRet(0) = "3"
            ElseIf strRet = "4" Then
                dsobj.Tables(0).Columns.Remove("MSG")
                dsobj.DataSetName = "DATASET"
                StrLclRet(0) = "4"
                StrLclRet(1) = objdev.FnDSToXML(dsobj)
            ElseIf strRet = "5" Then
                StrLclRet(0) = "5"
            Else
                StrLclRet(0) = "0"
            End If
            Return StrLclRet
        Catch ex As Exception
            Throw
        End Try
    End Function


#Region "405 Function get Unauthorized Record for adding FeeXmap"
    ''' <summary>
    ''' Same lookup and mapping as FnGETUnAuth, against SAM_sGETUNAUTHRZDTXN: the first cell "0"
    ''' gives "0" with the text "Nothing", and anything else gives "-1" with the full DataSet as
    ''' XML.
    ''' </summary>
    Public Function FnGETUnAuthTXN(ByVal StrUnqID As String, ByVal Pk_ID As String) As String()
        dsobj = New DataSet
        Dim ErrStatus As String
        Dim ArgsArray(2) As String
        Try
            colparam = New Collection
            colparam.Add(Pk_ID)
            colparamName = New Collection
            colparamName.Add("@p_PkID")

            dsobj = objTxn.FuncSPRtnDS(StrUnqID, "SAM_sGETUNAUTHRZDTXN", colparamName, colparam)
            ErrStatus = dsobj.Tables(0).Rows(0)(0)
            If ErrStatus <> "0" Then
                ArgsArray(0) = "-1"
                ArgsArray(1) = objdev.FnDSToXML(dsobj)
            Else
                ArgsArray(0) = "0"
                ArgsArray(1) = "Nothing"
            End If
            Return ArgsArray
        Catch ex As Exception
            Throw
        End Try

    End Function
#End Region
#Region "443 Function SAM_sDELETEUNAUTHTXN"
    ''' <summary>
    ''' Deletes pending transaction records for the operations listed in the payload. Its parameters
    ''' come in a different order from the reject call (UIMapID and InsgrpID before BrID), so both
    ''' lists must be edited together.
    ''' </summary>
    Public Function FnDeleteUnAuthTXN(ByVal StrUniqID As String, ByVal StrVal As String) As String()
        Dim StrXmlstring, StrXml As String
        Try
            Dim i As Integer
            Dim ds As New DataSet
            colparamName = New Collection()
            ds = objdev.FnXMLToDS(StrVal, "")
            Dim StrOprID As String = ds.Tables(0).Rows(0).Item("OprtnID")
            Dim values() As String = StrOprID.Split("|")
            For i = 0 To values.Length - 1
                StrXmlstring = StrXmlstring & "<OprXML><OprtnID>" & values(i) & "</OprtnID></OprXML>"
            Next i
            StrXml = "<NewDataSet>" & StrXmlstring & "</NewDataSet>"

            colparamName.Add("@p_ScrID")
            colparamName.Add("@p_OprtnID")
            colparamName.Add("@p_SetlmntID")
            colparamName.Add("@p_UIMapID")
            colparamName.Add("@p_InsgrpID")
            colparamName.Add("@p_BrID")

            colparam = New Collection()
            colparam.Add(ds.Tables(0).Rows(0).Item("ScrID"))
            colparam.Add(StrXml)
            colparam.Add(ds.Tables(0).Rows(0).Item("SetlmntID"))
            colparam.Add(ds.Tables(0).Rows(0).Item("UIMapID"))
            colparam.Add(ds.Tables(0).Rows(0).Item("InsgrpID"))
            colparam.Add(ds.Tables(0).Rows(0).Item("BrID"))
            intRet = objTxn.FuncExecuteSP(StrUniqID, "SAM_sDELETEUNAUTHTXN", colparamName, colparam, 1)

            ' Unlike FnDeleteUnAuth, only a count above zero is success; zero or a negative count
            ' gives "0".
            If intRet > 0 Then
                StrLclRet(0) = "-1"
                StrLclRet(1) = "Deleted Successfully"
                Return StrLclRet
            Else
                StrLclRet(0) = "0"
                StrLclRet(1) = "Deletion Failed"
                Return StrLclRet
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
#Region "489 Check Appr Exist"
    ''' <summary>
    ''' Checks a screen through SAM_sCHKAPPRV. The first result cell "-1" is passed back as "-1" and
    ''' every other value becomes "0", with no message in element 1.
    ''' </summary>
    Public Function FnChkApprv(ByVal StrUnqID As String, ByVal ScrID As String) As String()
        dsobj = New DataSet
        Dim ErrStatus As String
        Dim ArgsArray(2) As String
        Try
            colparam = New Collection
            colparam.Add(ScrID)
            colparamName = New Collection
            colparamName.Add("@p_ScrID")

            dsobj = objTxn.FuncSPRtnDS(StrUnqID, "SAM_sCHKAPPRV", colparamName, colparam)
            ErrStatus = dsobj.Tables(0).Rows(0)(0)
            If ErrStatus = "-1" Then
                ArgsArray(0) = "-1"
            Else
                ArgsArray(0) = "0"
            End If
            Return ArgsArray
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Transaction form of FnChkApprv: it parses the payload, expands OprtnID as the other TXN
    ''' methods do, and maps the first result cell to "-1" or "0".
    ''' </summary>
    Public Function FnChkApprvTXN(ByVal strUnqID As String, ByVal StrVal As String) As String()
        dsobj = New DataSet
        Dim ds As New DataSet
        Dim ErrStatus As String
        Dim ArgsArray(2) As String
        Dim StrXmlstring, StrXml As String
        Try
            Dim i As Integer

            ds = objdev.FnXMLToDS(StrVal, "")
            Dim StrOprID As String = ds.Tables(0).Rows(0).Item("OprtnID")

            Dim values() As String = StrOprID.Split("|")
            For i = 0 To values.Length - 1
                StrXmlstring = StrXmlstring & "<OprXML><OprtnID>" & values(i) & "</OprtnID></OprXML>"
            Next i
            StrXml = "<NewDataSet>" & StrXmlstring & "</NewDataSet>"

            ' Five values only; InsgrpID and the user and date columns are not sent to
            ' SAM_sCHKAPPRVTXN.
            colparam = New Collection
            colparam.Add(ds.Tables(0).Rows(0).Item("ScrID"))
            colparam.Add(StrXml)
            colparam.Add(ds.Tables(0).Rows(0).Item("SetlmntID"))
            colparam.Add(ds.Tables(0).Rows(0).Item("UIMapID"))
            colparam.Add(ds.Tables(0).Rows(0).Item("BrID"))
            colparamName = New Collection
            colparamName.Add("@p_ScrID")
            colparamName.Add("@p_OprtnID")
            colparamName.Add("@p_SetlmntID")
            colparamName.Add("@p_UIMapID")
            colparamName.Add("@p_BrID")
            dsobj = objTxn.FuncSPRtnDS(strUnqID, "SAM_sCHKAPPRVTXN", colparamName, colparam)
            ErrStatus = dsobj.Tables(0).Rows(0)(0)
            If ErrStatus = "-1" Then
                ArgsArray(0) = "-1"
            Else
                ArgsArray(0) = "0"
            End If
            Return ArgsArray
        Catch ex As Exception
            Throw
        End Try
    End Function
#Region "SMS_sSelPenApprvLvlEnt"
    ''' <summary>
    ''' Asks SAM_sSelPenApprvLvlEnt for a pending approval level by menu ID, main value and branch,
    ''' and returns "-1" with the first cell of the first row, or "0" when nothing comes back.
    ''' </summary>
    Function Fn_SAM_sSelPenApprvLvlEnt(ByVal strUniqueID As String, _
                                       ByVal strMnuID As String, _
                                       ByVal strMainVal As String, _
                                       ByVal StrOprBrID As String) As String()
        Try
            ReDim StrLclRet(2)
            dsobj = New DataSet
            colparamName = New Collection()
            colparamName.Add("@p_MnuID")
            colparamName.Add("@p_MainVal")
            colparamName.Add("@p_OprBrID")

            colparam = New Collection()
            colparam.Add(strMnuID)
            colparam.Add(strMainVal)
            colparam.Add(StrOprBrID)
            dsobj = objTxn.FuncSPRtnDS(strUniqueID, "SAM_sSelPenApprvLvlEnt", colparamName, colparam)

            ' This method and Fn_SAM_sSelPenApprvLvl check the table and row counts first, so an
            ' empty result yields "0" instead of the exception the other lookups would raise.
            If dsobj.Tables.Count <> 0 Then
                If dsobj.Tables(0).Rows.Count <> 0 Then
                    ' The Integer -1 is stored as the string "-1" in the String array.
                    StrLclRet(0) = -1
                    ' The raw first cell is stored; a DBNull here fails the conversion to String
                    ' and the error is rethrown.
                    StrLclRet(1) = dsobj.Tables(0).Rows(0)(0)
                Else
                    StrLclRet(0) = 0
                End If
            Else
                StrLclRet(0) = 0
            End If

            Fn_SAM_sSelPenApprvLvlEnt = StrLclRet
        Catch
            Throw
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Transaction form of the pending-level query: it parses the payload with objTDll, expands
    ''' OprtnID into XML, sends the same eight fields as FnApproveTXN to SAM_sSelPenApprvLvl, and
    ''' returns the first result cell.
    ''' </summary>
    Function Fn_SAM_sSelPenApprvLvl(ByVal strUniqueID As String, _
                                   ByVal strXML As String) As String()
        Try
            Dim StrXmlstring, StrOprXml As String
            Dim i As Integer

            dsobj = New DataSet
            dsobj = objTDll.FnXMLToDS(strXML, "")
            Dim StrOprID As String = dsobj.Tables(0).Rows(0).Item("OprtnID")
            Dim values() As String = StrOprID.Split("|")
            For i = 0 To values.Length - 1
                StrXmlstring = StrXmlstring & "<OprXML><OprtnID>" & values(i) & "</OprtnID></OprXML>"
            Next i
            StrOprXml = "<NewDataSet>" & StrXmlstring & "</NewDataSet>"

            colparamName = New Collection()
            colparamName.Add("@p_ScrID")
            colparamName.Add("@p_OprtnID")
            colparamName.Add("@p_SetlmntID")
            colparamName.Add("@p_BrID")
            colparamName.Add("@p_UIMapID")
            colparamName.Add("@p_InsgrpID")
            colparamName.Add("@p_ApprvdBy")
            colparamName.Add("@p_ApprvdDt")

            colparam = New Collection()
            colparam.Add(dsobj.Tables(0).Rows(0)("ScrID"))
            colparam.Add(StrOprXml)
            colparam.Add(dsobj.Tables(0).Rows(0)("SetlmntID"))
            colparam.Add(dsobj.Tables(0).Rows(0)("BrID"))
            colparam.Add(dsobj.Tables(0).Rows(0)("UIMapID"))
            colparam.Add(dsobj.Tables(0).Rows(0)("InsgrpID"))
            ' As in FnApproveTXN, CrtdBy and CrtdDt from the payload fill the approver parameters.
            colparam.Add(dsobj.Tables(0).Rows(0)("CrtdBy"))
            colparam.Add(dsobj.Tables(0).Rows(0)("CrtdDt"))
            dsobj = objTxn.FuncSPRtnDS(strUniqueID, "SAM_sSelPenApprvLvl", colparamName, colparam)

            If dsobj.Tables.Count <> 0 Then
                ' There is no ReDim in this method, so on the "0" paths element 1 keeps whatever
                ' an earlier call on this instance left in the shared array.
                If dsobj.Tables(0).Rows.Count <> 0 Then
                    StrLclRet(0) = -1
                    StrLclRet(1) = dsobj.Tables(0).Rows(0)(0)
                Else
                    StrLclRet(0) = 0
                End If
            Else
                StrLclRet(0) = 0
            End If

            Fn_SAM_sSelPenApprvLvl = StrLclRet
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Deletes the pending records for a menu ID and main value through SAM_sDeleteUnauthRecs. Any
    ''' non-zero count gives "-1" and zero gives "0"; the strlang argument is not passed to the
    ''' procedure.
    ''' </summary>
    Public Function FnDelUnAuthRecs(ByVal strunqid As String, ByVal strmnuid As String, ByVal scrmainval As String, ByVal strlang As String) As String()
        Try
            colparam = New Collection
            colparam.Add(strmnuid)
            colparam.Add(scrmainval)
            colparamName = New Collection
            colparamName.Add("@p_MnuID")
            colparamName.Add("@p_MainVal")

            intRet = objTxn.FuncExecuteSP(strunqid, "SAM_sDeleteUnauthRecs", colparamName, colparam, 3)
            If intRet = 0 Then
                StrLclRet(0) = "0"
                StrLclRet(1) = "Deletion Failed"
            Else
                StrLclRet(0) = "-1"
                StrLclRet(1) = "Deleted Successfully"
            End If
            Return StrLclRet

        Catch ex As Exception
            Throw
        End Try
    End Function
End Class
End Namespace
