' Moves cash denomination breakdowns between callers and stored procedures, for records keyed
' either by a transaction or by a vault. Read methods pass parallel collections of parameter names
' and values to a procedure through objTxn and turn the first result table into XML text. Write
' methods parse the caller's XML into a DataSet, stamp every row with header fields in FnAddToDS,
' and send the reserialised XML as one procedure parameter. Each public method reports through the
' shared StrRtn array, with "-1" in slot 0 for success and "0" otherwise, and every exception is
' rethrown unchanged.
Imports TTDataAccess.FRW.TTDataAccess
Imports LORDETRA.FRW.TTDeveloper
Namespace TTDenomination
Public Class clsDenomination
    Inherits MarshalByRefObject


#Region " Class/Module Level Variables "
    ''' <summary>
    ''' StrManip helper that converts between XML text and DataSets in both directions.
    ''' </summary>
    Dim objTdll As New StrManip
    ''' <summary>
    ''' Runs every stored procedure call made by this class.
    ''' </summary>
    Dim objTxn As New DAComCon
    ''' <summary>
    ''' DSObj, colPmName, colParam and intResult are reassigned per call and shared by all methods,
    ''' so calls on one instance must not overlap.
    ''' </summary>
    Dim DSObj As DataSet
    Dim colPmName As Collection
    Dim colParam As Collection
    Dim intResult As Integer
    ''' <summary>
    ''' Three-slot result array that every public method returns by reference, so a caller still
    ''' holding an earlier result sees it change on the next call.
    ''' </summary>
    Dim StrRtn(2) As String
#End Region

    '/*
    'Function Name   :  FnGetDenomXml
    'Arguement(s) In :  StrUnqID (Customer Unique GUID)
    'Arguement(s) Out:  StrRtn(0) - Result Flag, StrRtn(1) - Output Table XML
    'Purpose         :  This Function is used to Get BankBook's Denomination Details.
    ' */

    Public Function FnGetDenomXml(ByVal StrUnqID As String, ByVal Purpose As String, ByVal CDID As String, ByVal OprBrID As String, ByVal BusnDt As String) As String()

        ' Accumulates one AccDenomD element per result row before it is wrapped.
        Dim strXMLString As String = ""
        Dim DSet As New DataSet
        Dim cnt As Int32
        Try
            colPmName = New Collection
            colParam = New Collection

            ' Names and values are matched by position, so both collections must list the same
            ' four parameters in the same order.
            With colPmName
                .Add("@p_Purpose")
                .Add("@p_TxID")
                .Add("@p_OprBrID")
                .Add("@p_BusnDt")
            End With

            With colParam
                .Add(Purpose)
                .Add(CDID)
                .Add(OprBrID)
                .Add(BusnDt)
            End With

            With objTxn
                DSet = .FuncSPRtnDS(StrUnqID, "CSH_sSelDenomXml", colPmName, colParam)
                If DSet.Tables.Count > 0 Then
                    If DSet.Tables(0).Rows.Count > 0 Then
                        For cnt = 0 To DSet.Tables(0).Rows.Count - 1
                            ' Row fields are concatenated into attribute text as they come from
                            ' the table; two rows give two self-closing AccDenomD elements in
                            ' order.
                            strXMLString &= "<AccDenomD Denom_Fk='" & DSet.Tables(0).Rows(cnt)("Denom_Fk") & "' RecdCnt='" & DSet.Tables(0).Rows(cnt)("RecdCnt") & "' IssdCnt='" & DSet.Tables(0).Rows(cnt)("IssdCnt") & "' RecdAmt='" & DSet.Tables(0).Rows(cnt)("RecdAmt") & "' IssdAmt='" & DSet.Tables(0).Rows(cnt)("IssdAmt") & "' TotValue='" & DSet.Tables(0).Rows(cnt)("TotValue") & "' CyID='" & DSet.Tables(0).Rows(cnt)("CyID") & "' />"
                        Next
                    End If
                End If
            End With

            ' An empty accumulator means no table or no rows, reported as "0" with an empty XML
            ' slot.
            If strXMLString <> "" Then
                strXMLString = "<CASHGRID>" & strXMLString & "</CASHGRID>"
                StrRtn(0) = "-1" 'Success
                StrRtn(1) = strXMLString 'return Output Table XML
                Return StrRtn
            Else
                StrRtn(0) = "0"
                StrRtn(1) = ""
                Return StrRtn
            End If
        Catch
            Throw
        Finally
            ' Only drops the local reference; the DataSet is not disposed here.
            DSet = Nothing
        End Try
    End Function

    '/*
    'Function Name   :  FnInsDenomDet
    'Arguement(s) In :  StrUnqID (Customer Unique GUID), and Transaction Details.
    'Arguement(s) Out:  StrRtn(0) - Result Flag
    'Purpose         :  This Function is used to Insert BankBook's Denomination Details.
    ' */

    Public Function FnInsDenomDet(ByVal strUnqID As String, ByVal XMLstring As String, ByVal TxnID As String, ByVal Purpose As String, ByVal CrtdBy As String, ByVal CrtdDt As String, ByVal OprBrID As String, ByVal BusnDt As String) As String()
        Try
            Dim colPValueD As New Collection
            colPmName = New Collection
            ' Reset so that skipping the write (empty XML) reports "0".
            intResult = 0

            With colPmName
                .Add("@p_Purpose")
                .Add("@p_TxID")
                .Add("@p_OprBrID")
                .Add("@p_BusnDt")
            End With

            With colPValueD
                .Add(Purpose)
                ' Val reads the leading number, so "42" and "42abc" both pass 42 and an empty ID
                ' passes 0.
                .Add(Val(TxnID))
                .Add(OprBrID)
                .Add(BusnDt)
            End With

            With objTxn
                If XMLstring <> "" Then
                    ' Parsed before the scope opens; FnAddToDS later adds its columns to this
                    ' DataSet's first table.
                    DSObj = objTdll.FnXMLToDS(XMLstring, "")
                    ' The delete runs with the same four keys before the insert, and only when XML
                    ' was given. Both run in one transaction, so a failed insert keeps the old rows.
                    Using scope As New Transactions.TransactionScope
                        .FuncExecuteSP(strUnqID, "CSH_sDelDenomDet", colPmName, colPValueD, DAComCon.UdtCnnType.NoTransaction)
                        ' Fresh collections replace the four delete parameters with the single XML
                        ' parameter for the insert.
                        colPmName = New Collection()
                        colParam = New Collection()
                        colPmName.Add("@p_TxnXML")
                        colParam.Add(FnAddToDS(TxnID, Purpose, CrtdBy, CrtdDt, OprBrID, BusnDt, DSObj))
                        intResult = .FuncExecuteSP(strUnqID, "CSH_sInsDenomDet", colPmName, colParam, DAComCon.UdtCnnType.BeginTransaction)
                        scope.Complete()
                    End Using
                End If
            End With
            ' A nonzero result from the insert counts as success; when no XML was given the insert
            ' never runs and the flag is "0".
            If intResult <> 0 Then
                StrRtn(0) = "-1" 'Success
            Else
                StrRtn(0) = "0"
            End If
            Return StrRtn
        Catch
            Throw
        Finally
            DSObj = Nothing
        End Try
    End Function

    Public Function FnGetDenomValues(ByVal strUnqID As String, ByRef Coln As Collection) As String()
        Try
            DSObj = New DataSet
            ' Preset to "0" so that no rows leaves the failure flag; slot 1 is only written when
            ' rows exist.
            StrRtn(0) = "0"
            With objTxn
                colPmName = New Collection()
                colPmName.Add("@p_CurrID_FK")
                ' Coln is the caller's value collection for the one @p_CurrID_FK name, so it must
                ' hold exactly one value in matching position.
                DSObj = .FuncSPRtnDS(strUnqID, "CSH_sGetDenomValues", colPmName, Coln)

                If Not DSObj Is Nothing Then
                    If (DSObj.Tables.Count > 0) Then
                        If (DSObj.Tables(0).Rows.Count > 0) Then
                            StrRtn(0) = "-1"
                            ' The whole result DataSet is serialised by the helper, not just the
                            ' first table's rows.
                            StrRtn(1) = objTdll.FnDSToXML(DSObj)
                        End If
                    End If
                End If
            End With
            Return StrRtn
        Catch
            Throw
        Finally
            DSObj = Nothing
        End Try
    End Function

    Public Function FnGetCyID(ByVal strUnqID As String) As String()
        Dim DSet As New DataSet
        Dim cnt As Integer
        Dim CurrSTR As String = ""

        Try

            StrRtn(0) = "0"

            With objTxn
                ' Called with the procedure name only, so no parameters are sent.
                DSet = .FuncSPRtnDS(strUnqID, "SAM_sGetCyID")
            End With

            If DSet.Tables.Count > 0 Then
                ' Builds a comma-separated list with no trailing comma, e.g. rows A, B, C give
                ' "A,B,C"; one row gives "A".
                For cnt = 0 To DSet.Tables(0).Rows.Count - 1
                    If Not cnt = (DSet.Tables(0).Rows.Count - 1) Then
                        CurrSTR += DSet.Tables(0).Rows(cnt)("CyID") + ","
                    Else
                        CurrSTR += DSet.Tables(0).Rows(cnt)("CyID")
                    End If
                Next
            End If
            ' Zero rows leave CurrSTR empty and the preset "0" flag in place.
            If CurrSTR <> "" Then
                StrRtn(0) = "-1" 'Success
                StrRtn(1) = CurrSTR
            End If
            Return StrRtn
        Catch
            Throw
        End Try
    End Function

    '/*
    'Function Name   :  FnGetVaultDenomXml
    'Arguement(s) In :  StrUnqID (Customer Unique GUID)
    'Arguement(s) Out:  StrRtn(0) - Result Flag, StrRtn(1) - Output Table XML
    'Purpose         :  This Function is used to Get vault's Denomination Details.
    ' */

    Public Function FnGetVaultDenomXml(ByVal StrUnqID As String, ByVal Purpose As String, ByVal strVaultID As String, ByVal OprBrID As String, ByVal BusnDt As String) As String()

        ' Same AccDenomD/CASHGRID shape as FnGetDenomXml, so callers can parse transaction and
        ' vault results alike.
        Dim strXMLString As String = ""
        Dim DSet As New DataSet
        Dim cnt As Int32
        Try
            colPmName = New Collection
            colParam = New Collection

            With colPmName
                .Add("@p_Purpose")
                .Add("@p_VaultID")
                .Add("@p_OprBrID")
                .Add("@p_BusnDt")
            End With

            With colParam
                .Add(Purpose)
                .Add(strVaultID)
                .Add(OprBrID)
                .Add(BusnDt)
            End With

            With objTxn
                ' The vault ID is passed as a string, unlike the Val-converted transaction ID used
                ' on insert.
                DSet = .FuncSPRtnDS(StrUnqID, "CSH_sSelVaultDenomXml", colPmName, colParam)
                If DSet.Tables.Count > 0 Then
                    If DSet.Tables(0).Rows.Count > 0 Then
                        For cnt = 0 To DSet.Tables(0).Rows.Count - 1
                            strXMLString &= "<AccDenomD Denom_Fk='" & DSet.Tables(0).Rows(cnt)("Denom_Fk") & "' RecdCnt='" & DSet.Tables(0).Rows(cnt)("RecdCnt") & "' IssdCnt='" & DSet.Tables(0).Rows(cnt)("IssdCnt") & "' RecdAmt='" & DSet.Tables(0).Rows(cnt)("RecdAmt") & "' IssdAmt='" & DSet.Tables(0).Rows(cnt)("IssdAmt") & "' TotValue='" & DSet.Tables(0).Rows(cnt)("TotValue") & "' CyID='" & DSet.Tables(0).Rows(cnt)("CyID") & "' />"
                        Next
                    End If
                End If
            End With
            If strXMLString <> "" Then
                strXMLString = "<CASHGRID>" & strXMLString & "</CASHGRID>"
                StrRtn(0) = "-1" 'Success
                StrRtn(1) = strXMLString 'return Output Table XML
                Return StrRtn
            Else
                StrRtn(0) = "0"
                StrRtn(1) = ""
                Return StrRtn
            End If
        Catch
            Throw
        Finally
            DSet = Nothing
        End Try
    End Function

    '/*
    'Function Name   :  FnInsVaultDenomDet
    'Arguement(s) In :  StrUnqID (Customer Unique GUID), and Transaction Details.
    'Arguement(s) Out:  StrRtn(0) - Result Flag
    'Purpose         :  This Function is used to Insert Vault's Denomination Details.
    ' */

    Public Function FnInsVaultDenomDet(ByVal strUnqID As String, ByVal XMLstring As String, ByVal strVaultID As String, ByVal Purpose As String, ByVal CrtdBy As String, ByVal CrtdDt As String, ByVal OprBrID As String, ByVal BusnDt As String) As String()
        Try
            Dim colPValueD As New Collection
            colPmName = New Collection
            ' Reset so an empty XML argument returns "0".
            intResult = 0

            With colPmName
                .Add("@p_Purpose")
                .Add("@p_VaultID")
                .Add("@p_OprBrID")
                .Add("@p_BusnDt")
            End With

            With colPValueD
                .Add(Purpose)
                .Add(strVaultID)
                .Add(OprBrID)
                .Add(BusnDt)
            End With

            With objTxn
                If XMLstring <> "" Then
                    DSObj = objTdll.FnXMLToDS(XMLstring, "")
                    ' Only the single XML parameter is sent here; the insert is not preceded by a
                    ' delete as in FnInsDenomDet.
                    colPmName = New Collection()
                    colParam = New Collection()
                    colPmName.Add("@p_TxnXML")
                    ' The vault ID fills the TxnID column, so FnAddToDS stores Val(strVaultID)
                    ' there.
                    colParam.Add(FnAddToDS(strVaultID, Purpose, CrtdBy, CrtdDt, OprBrID, BusnDt, DSObj))
                    intResult = .FuncExecuteSP(strUnqID, "CSH_sInsVltDenomDet", colPmName, colParam, DAComCon.UdtCnnType.BeginTransaction)
                End If
            End With
            If intResult <> 0 Then
                StrRtn(0) = "-1" 'Success
            Else
                StrRtn(0) = "0"
            End If
            Return StrRtn
        Catch
            Throw
        Finally
            DSObj = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Mutates the given DataSet in place, then returns its reserialised text from the helper.
    ''' </summary>
    Private Function FnAddToDS(ByVal TxnID As String, ByVal Purpose As String, ByVal CrtdBy As String, ByVal CrtdDt As String, ByVal OprBrID As String, ByVal BusnDt As String, ByVal DSet As DataSet) As String
        'Purpose                 :This Function is used to add Denomination details to the Dataset.

        Dim i As Integer
        Try
            ' Columns.Add throws if the first table already has a column of that name, so each
            ' DataSet may pass through here only once; a fresh parse per insert ensures this.
            DSet.Tables(0).Columns.Add("TxnID")
            DSet.Tables(0).Columns.Add("Purp")
            DSet.Tables(0).Columns.Add("CrtdDt")
            DSet.Tables(0).Columns.Add("CrtdBy")
            DSet.Tables(0).Columns.Add("OprBrID")
            DSet.Tables(0).Columns.Add("BusnDt")

            ' Every row gets identical header values, e.g. three denomination rows all carry the
            ' same TxnID, purpose, creator and business date.
            For i = 0 To DSet.Tables(0).Rows.Count - 1
                ' Val turns the ID into a number, so "" becomes 0 and trailing non-digits are
                ' dropped.
                DSet.Tables(0).Rows(i)("TxnID") = Val(TxnID)
                DSet.Tables(0).Rows(i)("Purp") = Purpose
                DSet.Tables(0).Rows(i)("CrtdDt") = CrtdDt
                DSet.Tables(0).Rows(i)("CrtdBy") = CrtdBy
                DSet.Tables(0).Rows(i)("OprBrID") = OprBrID
                DSet.Tables(0).Rows(i)("BusnDt") = BusnDt
            Next
            Return objTdll.FnXMLInAttrFrmt(DSet)
        Catch
            Throw
        End Try
    End Function


End Class
End Namespace
