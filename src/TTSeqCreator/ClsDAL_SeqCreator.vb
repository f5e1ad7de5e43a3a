' Reads and stores numbering sequences kept in the database, each identified by a purpose and an
' optional location, and formats their numbers with a prefix and suffix. FuncInitComp must run
' first: it loads the database type and connection string from CBS_Config and creates the
' data-access object that every other method calls through. Each database method builds an ordered
' parameter collection, opens a fresh SqlClient or OLE DB connection chosen by that type, calls a
' stored procedure and closes the connection in its Finally block. GetNextValue computes the
' candidate next number and checks it against the maximum. SetNextValue recomputes that number and
' stores it with SeqInit_SetNextVal. The connections, readers, parameter collection and loop
' counters are class fields rather than locals, so each call overwrites them.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports LORDETRA.FRW.TTErrorHandler.ErrorHandler
Imports LORDETRA.FRW.CBS_Config


Namespace TTSeqCreator
    Public Class clsDAL_SeqCreator

        ''' <summary>
        ''' Supplies the database type and connection string that FuncInitComp reads.
        ''' </summary>
        Private objDBsys As New CBS_Config.CBS_Config
        ''' <summary>
        ''' Database type held as text; in every method 0 selects SqlClient and 1 selects OLE DB.
        ''' </summary>
        Private P_strType As String
        Private P_cnStr As String
        Private cnSQL As SqlConnection
        Private cnOLE As OleDbConnection
        Private objErr As LORDETRA.FRW.TTErrorHandler.ErrorHandler
        ''' <summary>
        ''' Created by FuncInitComp; all other methods call through it, so they fail until
        ''' FuncInitComp has run.
        ''' </summary>
        Private objDB As TTDataAccess.FRW.TTDataAccess.DataAccess
        ''' <summary>
        ''' Filled only by GetSeqProperties; the other methods just set it to Nothing.
        ''' </summary>
        Private drSqlRead As SqlDataReader
        Private droleRead As OleDbDataReader
        ''' <summary>
        ''' Holds the last DataSet returned by SeqInit_GetCurrentValue; only its first table and
        ''' first row are read.
        ''' </summary>
        Private DSobj As DataSet

        'declaration of variables
        Private colResult() As Collection
        Private colDisplay As New Collection
        ''' <summary>
        ''' Column index in GetNextValue; after GetSeqProperties it holds the index of the last row
        ''' read, or -1 when there was none.
        ''' </summary>
        Private lngRows As Integer
        Private lngCols As Integer
        Private lngLoop As Long
        ''' <summary>
        ''' Positional parameter list rebuilt by the methods that use it, so the order of the Add
        ''' calls is the order in which the procedure receives its values.
        ''' </summary>
        Private colparam As Collection

        'This function is for initialization of OPS Module at the start

        Private IntMax As Integer
        ''' <summary>
        ''' Prefix and suffix from the fourth and fifth columns, set only by the GetNextValue
        ''' overload that takes no caller-supplied text.
        ''' </summary>
        Private strPrefix As String
        Private strSufix As String

        ''' <summary>
        ''' Must be called once before any other method, because it reads the type and connection
        ''' string and builds objDB; exceptions are rethrown unchanged.
        ''' </summary>
        Public Function FuncInitComp()

            Try
                P_strType = objDBsys.GetDBType
                P_cnStr = objDBsys.GetCnStr
                objDB = New TTDataAccess.FRW.TTDataAccess.DataAccess
                objDB.propDBType = P_strType


            Catch ex As Exception
                Throw
            Finally
            End Try


        End Function

        ''' <summary>
        ''' Builds the display form of the stored current number from the first row of
        ''' SeqInit_GetCurrentValue: prefix, currentVal and sufix joined under key "Value", plus an
        ''' empty "Changed". Example: prefix "INV", currentVal 42 and sufix "/A" give "INV42/A".
        ''' When no row comes back, the connection does not open or the type is neither 0 nor 1, the
        ''' collection is returned empty.
        ''' </summary>
        Public Function GetCurrentValue(ByVal strPurpose As String, Optional ByVal StrLocation As String = "") As Collection
            Try
                Dim colResult As New Collection
                ' The procedure takes the purpose first and then the location, which defaults to
                ' an empty string.
                colparam = New Collection
                colparam.Add(strPurpose)
                colparam.Add(StrLocation)

                ' Comparing the text type with a number converts it, so "0" and "1" select the two
                ' providers.
                If P_strType = 0 Then
                    cnSQL = New SqlConnection
                    If objDB.FuncOpenConnection(P_cnStr, cnSQL) Then
                        Me.DSobj = objDB.FuncSPRtnDS(cnSQL, "SeqInit_GetCurrentValue", colparam)
                        If DSobj.Tables(0).Rows.Count > 0 Then
                            colResult.Add(DSobj.Tables(0).Rows(0)("prefix") & DSobj.Tables(0).Rows(0)("currentVal") & DSobj.Tables(0).Rows(0)("sufix"), "Value")
                            colResult.Add("", "Changed")
                        End If
                    End If
                ElseIf P_strType = 1 Then
                    cnOLE = New OleDbConnection
                    If objDB.FuncOpenConnection(P_cnStr, cnOLE) Then
                        Me.DSobj = objDB.FuncSPRtnDS(cnOLE, "SeqInit_GetCurrentValue", colparam)
                        If DSobj.Tables(0).Rows.Count > 0 Then
                            colResult.Add(DSobj.Tables(0).Rows(0)("prefix") & DSobj.Tables(0).Rows(0)("currentVal") & DSobj.Tables(0).Rows(0)("sufix"), "Value")
                            colResult.Add("", "Changed")
                        End If
                    End If
                End If
                Return colResult
            Catch ex As Exception
                Throw
            Finally
                ' Runs after the return value is fixed. It closes the connection for the type and
                ' clears the class-level colResult array, because the local colResult declared
                ' inside Try is out of scope here.
                If P_strType = 0 Then
                    cnSQL.Close()
                    drSqlRead = Nothing
                Else
                    cnOLE.Close()
                    droleRead = Nothing

                End If
                colResult = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Same lookup as the first overload, but the caller's prefix and suffix replace the stored
        ''' ones, so only currentVal comes from the database. Example: "PO-", currentVal 42 and ""
        ''' give "PO-42".
        ''' </summary>
        Public Function GetCurrentValue(ByVal strPurpose As String, ByVal strPrefixVal As String, ByVal strsuffixVal As String, Optional ByVal StrLocation As String = "") As Collection
            Try
                Dim colResult As New Collection
                colparam = New Collection
                colparam.Add(strPurpose)
                colparam.Add(StrLocation)

                If P_strType = 0 Then
                    cnSQL = New SqlConnection
                    If objDB.FuncOpenConnection(P_cnStr, cnSQL) Then
                        Me.DSobj = objDB.FuncSPRtnDS(cnSQL, "SeqInit_GetCurrentValue", colparam)
                        If DSobj.Tables(0).Rows.Count > 0 Then
                            colResult.Add(strPrefixVal & DSobj.Tables(0).Rows(0)("currentVal") & strsuffixVal, "Value")
                            colResult.Add("", "Changed")
                        End If
                    End If
                ElseIf P_strType = 1 Then
                    cnOLE = New OleDbConnection
                    If objDB.FuncOpenConnection(P_cnStr, cnOLE) Then
                        Me.DSobj = objDB.FuncSPRtnDS(cnOLE, "SeqInit_GetCurrentValue", colparam)
                        If DSobj.Tables(0).Rows.Count > 0 Then
                            colResult.Add(strPrefixVal & DSobj.Tables(0).Rows(0)("currentVal") & strsuffixVal, "Value")
                            colResult.Add("", "Changed")
                        End If
                    End If
                End If
                Return colResult
            Catch ex As Exception
                Throw
            Finally
                If P_strType = 0 Then
                    cnSQL.Close()
                    drSqlRead = Nothing
                Else
                    cnOLE.Close()
                    droleRead = Nothing

                End If
                colResult = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Computes, without storing it, the number SetNextValue would store, and reports whether
        ''' it is within the maximum. The first row is copied column by column into a 1-based
        ''' positional collection, so the code depends on the procedure's column order and needs a
        ''' row with at least seven columns. With no row the positional reads raise an exception,
        ''' which is rethrown.
        ''' </summary>
        Public Function GetNextValue(ByRef strPurpose As String, Optional ByVal StrLocation As String = "") As Collection
            Dim result As Integer
            Dim ClientResult As Collection = New Collection
            Randomize()

            Try

                Dim colResult As New Collection
                colparam = New Collection
                colparam.Add(strPurpose)
                colparam.Add(StrLocation)

                If P_strType = 0 Then
                    cnSQL = New SqlConnection
                    If objDB.FuncOpenConnection(P_cnStr, cnSQL) Then
                        Me.DSobj = objDB.FuncSPRtnDS(cnSQL, "SeqInit_GetCurrentValue", colparam)
                        If DSobj.Tables(0).Rows.Count > 0 Then
                            ' The class field lngRows serves as the column index. Items are added
                            ' without keys, so they are read back by position, with item 1 holding
                            ' column 0.
                            For Me.lngRows = 0 To DSobj.Tables(0).Columns.Count - 1
                                colResult.Add(DSobj.Tables(0).Rows(0)(lngRows))
                            Next
                        End If
                    End If
                ElseIf P_strType = 1 Then
                    cnOLE = New OleDbConnection
                    If objDB.FuncOpenConnection(P_cnStr, cnOLE) Then
                        Me.DSobj = objDB.FuncSPRtnDS(cnOLE, "SeqInit_GetCurrentValue", colparam)
                        If DSobj.Tables(0).Rows.Count > 0 Then
                            For Me.lngRows = 0 To DSobj.Tables(0).Columns.Count - 1
                                colResult.Add(DSobj.Tables(0).Rows(0)(lngRows))
                            Next
                        End If
                    End If

                End If
                ' When column 3 is 0, the sequence starts at the value in column 2; otherwise the
                ' next number is column 3 plus column 6. Example: 41 and 1 give 42, while 0 with
                ' column 2 equal to 1 gives 1.
                If colResult(3) = 0 Then
                    result = colResult(2)
                Else : result = colResult(3) + colResult(6)
                End If

                ' A null maximum becomes 0, which the checks below treat as unlimited.
                If IsDBNull(colResult(7)) Then
                    IntMax = 0
                Else
                    IntMax = colResult(7)
                End If

                If IsDBNull(colResult(4)) Then
                    strPrefix = ""
                Else
                    strPrefix = colResult(4)
                End If

                If IsDBNull(colResult(5)) Then
                    strSufix = ""
                Else
                    strSufix = colResult(5)
                End If

                ' Branch order matters. result <= IntMax first accepts values in range, IntMax = 0
                ' then accepts any value when there is no limit, and only after that is a larger
                ' value rejected. Example: with IntMax 100, 42 gives Value "INV42/A" and ClientVal
                ' 42, and 101 gives the error text; with IntMax 0, 101 is accepted.
                If result <= IntMax Then
                    ClientResult.Add(strPrefix & result & strSufix, "Value")
                    ClientResult.Add(result, "ClientVal")
                    ClientResult.Add("", "ErrMsg")
                ElseIf IntMax = 0 Then
                    ClientResult.Add(strPrefix & result & strSufix, "Value")
                    ClientResult.Add(result, "ClientVal")
                    ClientResult.Add("", "ErrMsg")
                ElseIf result > IntMax Then
                    ClientResult.Add("", "Value")
                    ClientResult.Add("Maximum Value Exceeded", "ErrMsg")
                Else
                    ClientResult.Add(strPrefix & colResult(0).Item("currentval") & strSufix, "Value")
                    ClientResult.Add(result, "ClientVal")
                    ClientResult.Add("", "ErrMsg")
                End If
                Return ClientResult
            Catch Ex As Exception
                Throw
            Finally
                If P_strType = 0 Then
                    cnSQL.Close()
                    drSqlRead = Nothing
                Else
                    cnOLE.Close()
                    droleRead = Nothing
                End If
                colResult = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Same computation and maximum check as the first overload, but the number is wrapped in
        ''' the caller's prefix and suffix. Columns 4 and 5 are not read, so strPrefix and strSufix
        ''' keep their earlier values.
        ''' </summary>
        Public Function GetNextValue(ByRef strPurpose As String, ByVal strPrefixVal As String, ByVal strsuffixVal As String, Optional ByVal StrLocation As String = "") As Collection
            Dim result As Integer
            Dim ClientResult As Collection = New Collection
            Randomize()

            Try

                Dim colResult As New Collection
                colparam = New Collection
                colparam.Add(strPurpose)
                colparam.Add(StrLocation)

                If P_strType = 0 Then
                    cnSQL = New SqlConnection
                    If objDB.FuncOpenConnection(P_cnStr, cnSQL) Then
                        Me.DSobj = objDB.FuncSPRtnDS(cnSQL, "SeqInit_GetCurrentValue", colparam)
                        If DSobj.Tables(0).Rows.Count > 0 Then
                            For Me.lngRows = 0 To DSobj.Tables(0).Columns.Count - 1
                                colResult.Add(DSobj.Tables(0).Rows(0)(lngRows))
                            Next
                        End If
                    End If
                ElseIf P_strType = 1 Then
                    cnOLE = New OleDbConnection
                    If objDB.FuncOpenConnection(P_cnStr, cnOLE) Then
                        Me.DSobj = objDB.FuncSPRtnDS(cnOLE, "SeqInit_GetCurrentValue", colparam)
                        If DSobj.Tables(0).Rows.Count > 0 Then
                            For Me.lngRows = 0 To DSobj.Tables(0).Columns.Count - 1
                                colResult.Add(DSobj.Tables(0).Rows(0)(lngRows))
                            Next
                        End If
                    End If

                End If
                If colResult(3) = 0 Then
                    result = colResult(2)
                Else : result = colResult(3) + colResult(6)
                End If

                If IsDBNull(colResult(7)) Then
                    IntMax = 0
                Else
                    IntMax = colResult(7)
                End If

                If result <= IntMax Then
                    ClientResult.Add((strPrefixVal & result & strsuffixVal), "Value")
                    ClientResult.Add(result, "ClientVal")
                    ClientResult.Add("", "ErrMsg")
                ElseIf IntMax = 0 Then
                    ClientResult.Add((strPrefixVal & result & strsuffixVal), "Value")
                    ClientResult.Add(result, "ClientVal")
                    ClientResult.Add("", "ErrMsg")
                ElseIf result > IntMax Then
                    ClientResult.Add("", "Value")
                    ClientResult.Add("Maximum Value Exceeded", "ErrMsg")
                Else
                    ClientResult.Add(strPrefixVal & colResult(0).Item("currentval") & strsuffixVal, "Value")
                    ClientResult.Add(result, "ClientVal")
                    ClientResult.Add("", "ErrMsg")
                End If

                Return ClientResult
            Catch Ex As Exception
                Throw
            Finally
                If P_strType = 0 Then
                    cnSQL.Close()
                    drSqlRead = Nothing
                Else
                    cnOLE.Close()
                    droleRead = Nothing
                End If
                colResult = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Sends ten values to SeqInit_Initialize in the exact order the procedure expects:
        ''' purpose, initial value, increment, maximum, prefix, suffix, year, month, location and
        ''' current value. Success, returned as 1, is reported only when the scalar result equals
        ''' -1; any other result gives 0.
        ''' </summary>
        Public Function InitializeSeqProperties(ByRef strPurpose As String, ByRef intInitalVal As Short, ByRef intIncrement As Short, ByRef intMaximum As Short, _
                                                ByRef strPrefix As String, ByRef strSufix As String, ByVal strYear As String, Optional ByVal strMonth As String = "", _
                                                Optional ByVal Location As String = "", Optional ByVal CurrentVal As Integer = 0) As Short
            ''''''''''''''''''''''''''''''''''''''
            'Purpose        : To Initialize the Sequence Creator Properties
            'Called by      : User Selects Back Button on SeqCreator Screen
            'Returns        : integer - Return 1 = sucess Return 0 = failure
            'Arguments      : Purpose to be altered, New Initial Value, New Increment,
            '                 New Maximum, New Prefix, New Year
            '                 New Month
            'Accessed By    : One variable for purpose
            'Exceptions     : Any errors encountered are re-raised.
            ''''''''''''''''''''''''''''''''''''''

            Try
                colparam = New Collection
                colparam.Add(strPurpose)
                colparam.Add(intInitalVal)
                colparam.Add(intIncrement)
                colparam.Add(intMaximum)
                colparam.Add(strPrefix)
                colparam.Add(strSufix)
                colparam.Add(strYear)
                colparam.Add(strMonth)
                colparam.Add(Location)
                colparam.Add(CurrentVal)
                If P_strType = 0 Then

                    cnSQL = New SqlConnection
                    objDB.FuncOpenConnection(P_cnStr, cnSQL)
                    If objDB.FuncExecuteSP(cnSQL, "SeqInit_Initialize", colparam, objDB.UdtCnnType.EXECUTE_SCALAR) = -1 Then
                        Return 1
                    Else : Return 0
                    End If

                ElseIf P_strType = 1 Then

                    cnOLE = New OleDbConnection
                    objDB.FuncOpenConnection(P_cnStr, cnOLE)
                    If objDB.FuncExecuteSP(cnOLE, "SeqInit_Initialize", colparam, objDB.UdtCnnType.EXECUTE_SCALAR) = -1 Then
                        Return 1
                    Else : Return 0
                    End If

                End If

            Catch ex As Exception
                InitializeSeqProperties = 0
                Throw
            Finally
                ' Clears the shared parameter list and releases the connection even when the
                ' procedure throws.
                colparam = Nothing

                If P_strType = 0 Then
                    cnSQL.Close()
                    cnSQL = Nothing

                Else
                    cnOLE.Close()
                    cnOLE = Nothing
                End If

            End Try
        End Function

        ''' <summary>
        ''' Returns every row of SeqInit_GetCurrentValue as an array with one Collection per row.
        ''' Each Collection is keyed by column name, so callers read values by name, for example
        ''' item "currentval" of element 0.
        ''' </summary>
        Public Function GetSeqProperties(ByVal strPurpose As String, Optional ByVal strLocation As String = "") As Collection()
            '''''''''''''''''''''''''''''''''''''
            'Purpose        : To Get the Current Sequence Values from 
            '                 db table 
            'Returns        : An array of values of the current values
            'Called by      : OPS
            'Arguments      : Purpose 
            'Accessed By    : values of purpose, location
            'Exceptions     : Any errors encountered are re-raised.
            ''''''''''''''''''''''''''''''''''''

            Try

                ' A local colparam is used here, which leaves the class field untouched.
                Dim colparam As New Collection
                colparam.Add(strPurpose)
                colparam.Add(strLocation)

                If P_strType = 0 Then

                    cnSQL = New SqlConnection
                    If objDB.FuncOpenConnection(P_cnStr, cnSQL) Then
                        Me.drSqlRead = objDB.FuncExecuteSP(cnSQL, "SeqInit_GetCurrentValue", colparam, objDB.UdtCnnType.DATA_READER)
                        lngRows = 0
                        ' The array grows by one element per row through ReDim Preserve. It starts
                        ' as Nothing because every method that touches the class-level colResult
                        ' clears it in Finally, so a call that reads no rows returns Nothing.
                        While drSqlRead.Read()
                            lngCols = drSqlRead.FieldCount
                            ReDim Preserve colResult(lngRows)
                            colResult(lngRows) = New Collection
                            For Me.lngLoop = 0 To lngCols - 1
                                colResult(lngRows).Add(drSqlRead(CInt(lngLoop)), drSqlRead.GetName(CInt(lngLoop)))
                            Next
                            lngRows = lngRows + 1
                        End While
                        ' Leaves lngRows at the index of the last row: three rows give 2, and no
                        ' rows give -1.
                        lngRows = lngRows - 1
                        lngLoop = 0
                    End If

                ElseIf P_strType = 1 Then

                    cnOLE = New OleDbConnection
                    If objDB.FuncOpenConnection(P_cnStr, cnOLE) Then
                        Me.droleRead = objDB.FuncExecuteSP(cnOLE, "SeqInit_GetCurrentValue", colparam, objDB.UdtCnnType.DATA_READER)
                        lngRows = 0
                        While droleRead.Read()
                            lngCols = droleRead.FieldCount
                            ReDim Preserve colResult(lngRows)
                            colResult(lngRows) = New Collection
                            For Me.lngLoop = 0 To lngCols - 1
                                colResult(lngRows).Add(droleRead(CInt(lngLoop)), droleRead.GetName(CInt(lngLoop)))
                            Next
                            lngRows = lngRows + 1
                        End While
                        lngRows = lngRows - 1
                        lngLoop = 0
                    End If

                End If
                Return colResult
            Catch ex As Exception
                Throw
            Finally

                ' The reader is Nothing when the connection did not open, hence the
                ' null-conditional Close. colResult is cleared only after the array has been
                ' handed back as the return value.
                If P_strType = 0 Then
                    cnSQL.Close()
                    Me.drSqlRead?.Close()
                    drSqlRead = Nothing
                Else
                    cnOLE.Close()
                    Me.droleRead?.Close()
                    droleRead = Nothing
                End If
                colResult = Nothing


            End Try
        End Function

        ''' <summary>
        ''' Follows the same pattern as InitializeSeqProperties with eight values and no location or
        ''' current value, sent to SeqInit_Update as a non-query. It returns 1 only when that call
        ''' yields -1.
        ''' </summary>
        Public Function ChangeSeqProperties(ByRef strPurpose As String, ByRef intInitalVal As Short, ByRef intIncrement As Short, ByRef intMaximum As Short, _
                                            ByRef strPrefix As String, ByRef strSufix As String, ByVal strYear As String, Optional ByVal strMonth As String = "") As Short
            ''''''''''''''''''''''''''''''''''''''
            'Purpose        : To Update the Sequence Creator Properties
            'Returns        : integer =1 Sucess - 0 Failure
            'Arguments      : Purpose to be altered, New Initial Value, New Increment,
            '                 New Maximum, New Prefix, New Year
            '                 New Month
            'Accessed By    : One variable for purpose
            'Exceptions     : Any errors encountered are re-raised.
            ''''''''''''''''''''''''''''''''''''''

            Try
                colparam = New Collection
                colparam.Add(strPurpose)
                colparam.Add(intInitalVal)
                colparam.Add(intIncrement)
                colparam.Add(intMaximum)
                colparam.Add(strPrefix)
                colparam.Add(strSufix)
                colparam.Add(strYear)
                colparam.Add(strMonth)
                If P_strType = 0 Then

                    cnSQL = New SqlConnection
                    objDB.FuncOpenConnection(P_cnStr, cnSQL)
                    If objDB.FuncExecuteSP(cnSQL, "SeqInit_Update", colparam, objDB.UdtCnnType.EXECUTE_NON_QUERY) = -1 Then
                        Return 1
                    Else : Return 0
                    End If
                ElseIf P_strType = 1 Then


                    cnOLE = New OleDbConnection
                    objDB.FuncOpenConnection(P_cnStr, cnOLE)
                    If objDB.FuncExecuteSP(cnOLE, "SeqInit_Update", colparam, objDB.UdtCnnType.EXECUTE_NON_QUERY) = -1 Then
                        Return 1
                    Else : Return 0
                    End If
                End If

            Catch ex As Exception
                ChangeSeqProperties = 0
                Throw
            Finally
                colparam = Nothing
                If P_strType = 0 Then
                    cnSQL.Close()
                    cnSQL = Nothing

                Else
                    cnOLE.Close()
                    cnOLE = Nothing
                End If

            End Try

        End Function

        ''' <summary>
        ''' Stores the number the caller is about to use. objValue must carry "value" and "ErrMsg"
        ''' keys, normally from an earlier GetNextValue. When objValue's value matches a fresh
        ''' computation, that number is stored and "Changed" = "0" is returned. Otherwise the fresh
        ''' number is stored and returned with "Changed" = "1", so the caller can show the number
        ''' actually used. On a match with a non-empty ErrMsg, nothing is stored and an empty
        ''' collection is returned. When the fresh computation exceeds the maximum, nothing is
        ''' stored and that result, with its "ErrMsg", is returned.
        ''' </summary>
        Public Function SetNextValue(ByRef objValue As Collection, ByRef strPurpose As String, Optional ByVal StrLocation As String = "") As Collection

            '''''''''''''''''''''''''''''''''
            'Purpose        : Will Update the Db seq creator tables with the 
            '                 next availale values
            'Arguments      : Name of the object for whom the serial no will
            '                 be updated
            'Returns        : Collection with the Changed flag and the Value
            'Accessed By    : purpose, value
            'Exceptions     : Any errors encountered are re-raised.
            '''''''''''''''''''''''''''''''''''

            Try
                Dim result As Integer
                Dim colResult As New Collection
                Dim colDisplay As New Collection


                ' GetNextValue opens and closes its own connection; the store below runs on a
                ' second connection opened afterwards.
                colResult = GetNextValue(strPurpose, StrLocation)
                colparam = New Collection

                ' VB Collection keys ignore case, so "value" finds the "Value" item GetNextValue
                ' added. Example: the caller was shown "INV42" and the fresh computation is still
                ' "INV42", so 42 is stored. If the sequence has since moved on, the fresh "INV43"
                ' differs and 43 is stored instead.
                If objValue("value") = colResult("value") Then
                    If objValue("ErrMsg") = "" Then
                        result = colResult("ClientVal")
                        ' The number, the purpose and the location, in the order SeqInit_SetNextVal
                        ' expects.
                        colparam.Add(result)
                        colparam.Add(strPurpose)
                        colparam.Add(StrLocation)
                        If P_strType = 0 Then
                            cnSQL = New SqlConnection
                            objDB.FuncOpenConnection(P_cnStr, cnSQL)
                            objDB.FuncExecuteSP(cnSQL, "SeqInit_SetNextVal", colparam, objDB.UdtCnnType.EXECUTE_NON_QUERY)
                        ElseIf P_strType = 1 Then
                            cnOLE = New OleDbConnection
                            objDB.FuncOpenConnection(P_cnStr, cnOLE)
                            objDB.FuncExecuteSP(cnOLE, "SeqInit_SetNextVal", colparam, objDB.UdtCnnType.EXECUTE_NON_QUERY)
                        End If
                        ' On a match, Value is returned as the text "0", not the number; the
                        ' caller keeps the value it already holds.
                        colDisplay.Add("0", "Changed")
                        colDisplay.Add("0", "Value")
                    End If
                Else
                    ' Item 2 is ClientVal only when the maximum was not exceeded. Otherwise the
                    ' fresh result, with its empty Value and its ErrMsg, is returned unstored.
                    If colResult("ErrMsg") <> "" Then Return colResult
                    result = colResult(2)
                    colparam.Add(result)
                    colparam.Add(strPurpose)
                    colparam.Add(StrLocation)

                    If P_strType = 0 Then
                        cnSQL = New SqlConnection
                        objDB.FuncOpenConnection(P_cnStr, cnSQL)
                        objDB.FuncExecuteSP(cnSQL, "SeqInit_SetNextVal", colparam, objDB.UdtCnnType.EXECUTE_NON_QUERY)
                    ElseIf P_strType = 1 Then
                        cnOLE = New OleDbConnection
                        objDB.FuncOpenConnection(P_cnStr, cnOLE)
                        objDB.FuncExecuteSP(cnOLE, "SeqInit_SetNextVal", colparam, objDB.UdtCnnType.EXECUTE_NON_QUERY)
                    End If

                    colDisplay.Add("1", "Changed")
                    colDisplay.Add(colResult("value"), "Value")

                End If

                Return colDisplay

            Catch ex As Exception
                Throw
            Finally
                colparam = Nothing

                ' Closes the shared connection field. When nothing was stored here, the field
                ' still refers to the connection GetNextValue already closed, and closing a closed
                ' connection has no effect.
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
