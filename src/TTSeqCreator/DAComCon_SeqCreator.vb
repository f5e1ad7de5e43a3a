' Builds formatted sequence numbers from per-purpose, per-location settings kept in the database,
' using stored procedures called through a TTDataAccess DAComCon instance. Some methods write
' those settings, others return the stored row as DataSet XML, and GetNextValue derives the next
' number from that row, adds prefix and suffix, and checks it against the stored maximum. Each
' call passes two collections that are paired by position: parameter names and their values.
' Instance fields such as colparam, DSobj, IntMax and the prefix and suffix strings are rewritten
' by each call, so every call on one instance works through the same fields.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Namespace TTSeqCreator
    Public Class DAComCon_SeqCreator
        Dim objErr As LORDETRA.FRW.TTErrorHandler.ErrorHandler
        ''' <summary>
        ''' Carries out every stored-procedure call in the class and is created together with the
        ''' instance.
        ''' </summary>
        Dim objDB As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Dim drSqlRead As SqlDataReader
        Dim droleRead As OleDbDataReader
        Dim DSobj As DataSet
        Dim colResult() As Collection
        Dim colDisplay As New Collection
        ''' <summary>
        ''' Used as the column loop counter in both GetNextValue overloads, so it is shared by them.
        ''' </summary>
        Dim lngRows As Integer
        Dim lngCols As Integer
        Dim lngLoop As Long
        Dim colparam As Collection
        ''' <summary>
        ''' Maximum read by GetNextValue; a NULL maximum becomes 0, and 0 switches the limit check
        ''' off.
        ''' </summary>
        Dim IntMax As Integer
        ''' <summary>
        ''' Set during a GetNextValue call and cleared to empty strings only when that call returns
        ''' normally.
        ''' </summary>
        Dim strPrefix, strSufix As String
        Dim strUniqueId As String
        ''' <summary>
        ''' Returns the XML of the SeqInit_GetCurrentValue DataSet unchanged, which is the same row
        ''' that GetNextValue reads by column position.
        ''' </summary>
        Public Function GetCurrentValue(ByVal UniqueId As String, ByVal strPurpose As String, Optional ByVal StrLocation As String = "") As String
            '**********************************************************************************************
            'Purpose    : Get the Current value From Database 
            '**********************************************************************************************
            Try
                strUniqueId = UniqueId
                Dim ColType As New Collection
                ' Names and values are matched by position: @Purpose goes with strPurpose and
                ' @Location with StrLocation, and an omitted location is sent as an empty string.
                ColType.Add("@Purpose")
                ColType.Add("@Location")
                colparam = New Collection
                colparam.Add(strPurpose)
                colparam.Add(StrLocation)
                Return objDB.FuncSPRtnDS(UniqueId, "SeqInit_GetCurrentValue", ColType, colparam).GetXml()

            Catch ex As Exception
                Throw
            End Try

        End Function
        ''' <summary>
        ''' Reads the stored settings row, computes the next number without writing it back, and
        ''' returns XML of a one-row table holding the prefixed value, the bare formatted value and
        ''' an error message.
        ''' </summary>
        Public Function GetNextValue(ByVal UniqueId As String, ByVal strPurpose As String, Optional ByVal StrLocation As String = "") As String
            '**********************************************************************************************
            'Purpose    : Get the Next value based on initialisation 
            '**********************************************************************************************
            strUniqueId = UniqueId
            Dim NextVal As Long
            Dim ColType As Collection

            Randomize()
            Dim MyValue As String
            Dim CollSeqDetails As Collection
            Dim dColumnaddHead As DataColumnCollection
            Dim dRow As DataRow


            Try
                CollSeqDetails = New Collection
                ColType = New Collection
                ColType.Add("@Purpose")
                ColType.Add("@Location")
                colparam = New Collection
                colparam.Add(strPurpose)
                colparam.Add(StrLocation)

                ' Only the first row of the first table is used; any further rows are ignored.
                DSobj = objDB.FuncSPRtnDS(UniqueId, "SeqInit_GetCurrentValue", ColType, colparam)
                If DSobj.Tables(0).Rows.Count > 0 Then
                    ' Copies each column of that row into a Collection, which is 1-based, so
                    ' Item(1) is the first column and the numbers below are column positions.
                    For lngRows = 0 To DSobj.Tables(0).Columns.Count - 1
                        CollSeqDetails.Add(DSobj.Tables(0).Rows(0).Item(lngRows))
                    Next
                End If

                DSobj.Dispose()
                DSobj = Nothing
                ' When the third column is 0, the second column is used as is; otherwise the sixth
                ' column is added to it, for example 5 plus 1 gives 6. If the procedure returned
                ' no row, the collection is empty, reading Item(3) raises an error, and that error
                ' is rethrown.
                If CDbl(CollSeqDetails.Item(3)) = 0 Then
                    NextVal = CollSeqDetails.Item(2)
                Else
                    NextVal = CollSeqDetails.Item(3) + CollSeqDetails.Item(6)

                End If
                ' The eleventh column holds the padding width, and NextVal is narrowed to
                ' Integer for formatting.
                MyValue = FnFormatValue(CollSeqDetails.Item(11), NextVal)

                ' NULL checks stop DBNull from reaching the Integer and String assignments; a NULL
                ' prefix or suffix becomes an empty string.
                If IsDBNull(CollSeqDetails.Item(7)) Then
                    IntMax = 0
                Else
                    IntMax = CollSeqDetails.Item(7)
                End If
                If IsDBNull(CollSeqDetails.Item(4)) Then
                    strPrefix = ""
                Else
                    strPrefix = CollSeqDetails.Item(4)
                End If
                If IsDBNull(CollSeqDetails.Item(5)) Then
                    strSufix = ""
                Else
                    strSufix = CollSeqDetails.Item(5)
                End If

                ' The result is built as a new DataSet so that GetXml yields a SeqCreator element
                ' holding Value, ClientVal and ErrMsg.
                DSobj = New DataSet
                DSobj.DataSetName = "Table"
                DSobj.Tables.Add("SeqCreator")

                dColumnaddHead = DSobj.Tables(0).Columns
                With dColumnaddHead
                    .Add("Value", System.Type.GetType("System.String"))
                    .Add("ClientVal", System.Type.GetType("System.String"))
                    .Add("ErrMsg", System.Type.GetType("System.String"))
                End With
                'Rows
                dRow = DSobj.Tables(0).NewRow
                DSobj.Tables(0).Rows.Add(dRow)
                ' Example: with NextVal 6, width 4, prefix "AB" and maximum 10, Value is "AB0006"
                ' and ClientVal is "0006". With maximum 5, both are empty and ErrMsg reports the
                ' excess. CInt fails if NextVal is outside Integer range.
                If (CInt(NextVal) <= IntMax) Then
                    With DSobj.Tables(0).Rows(0)
                        .Item("Value") = strPrefix & MyValue & strSufix
                        .Item("ClientVal") = MyValue
                        .Item("ErrMsg") = ""
                    End With
                ElseIf IntMax = 0 Then
                    With DSobj.Tables(0).Rows(0)
                        .Item("Value") = strPrefix & MyValue & strSufix
                        .Item("ClientVal") = MyValue
                        .Item("ErrMsg") = ""
                    End With
                ElseIf CInt(NextVal) > IntMax Then
                    With DSobj.Tables(0).Rows(0)
                        .Item("Value") = ""
                        .Item("ClientVal") = ""
                        .Item("ErrMsg") = "Maximum Value Exceeded"
                    End With
                Else
                    With DSobj.Tables(0).Rows(0)
                        .Item("Value") = strPrefix & FnFormatValue(CollSeqDetails.Item(11), CollSeqDetails.Item(0).Item("currentval")) & strSufix
                        .Item("ClientVal") = MyValue
                        .Item("ErrMsg") = ""
                    End With
                End If
                ' Clears the shared fields so the next call starts from empty strings, but only on
                ' this normal return path.
                strPrefix = ""
                strSufix = ""
                Return DSobj.GetXml

            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Follows the same steps and rules as the overload without prefix and suffix arguments, but
        ''' formats with the caller's prefix and suffix instead of the stored ones.
        ''' </summary>
        Public Function GetNextValue(ByVal UniqueId As String, ByVal strPurpose As String, ByVal strPrefixVal As String, ByVal strsuffixVal As String, Optional ByVal StrLocation As String = "") As String
            '**********************************************************************************************
            'Purpose    : Get the Next value based on initialisation 
            '**********************************************************************************************
            strUniqueId = UniqueId
            ' Same column positions and limit rules as the other overload, except that the stored
            ' prefix and suffix columns are never read.
            Dim NextVal As Long
            Dim ColType As Collection

            Randomize()
            Dim MyValue As String
            Dim CollSeqDetails As Collection
            Dim dColumnaddHead As DataColumnCollection
            Dim dRow As DataRow


            Try
                CollSeqDetails = New Collection
                colparam = New Collection
                ColType = New Collection
                ColType.Add("@Purpose")
                ColType.Add("@Location")
                colparam.Add(strPurpose)
                colparam.Add(StrLocation)
                ' The DataSet returned here is replaced further down without first being disposed.
                DSobj = objDB.FuncSPRtnDS(UniqueId, "SeqInit_GetCurrentValue", ColType, colparam)
                If DSobj.Tables(0).Rows.Count > 0 Then
                    For lngRows = 0 To DSobj.Tables(0).Columns.Count - 1
                        CollSeqDetails.Add(DSobj.Tables(0).Rows(0).Item(lngRows))
                    Next

                End If

                ' Third column 0 selects the second column; otherwise the sixth column is added to
                ' the third.
                If CDbl(CollSeqDetails.Item(3)) = 0 Then
                    NextVal = CollSeqDetails.Item(2)
                Else
                    NextVal = CollSeqDetails.Item(3) + CollSeqDetails.Item(6)

                End If
                MyValue = FnFormatValue(CollSeqDetails.Item(11), NextVal)

                If IsDBNull(CollSeqDetails.Item(7)) Then
                    IntMax = 0
                Else
                    IntMax = CollSeqDetails.Item(7)
                End If
                ' Caller values are used as given; a Nothing prefix or suffix adds nothing when
                ' joined with the VB & operator.
                strPrefix = strPrefixVal
                strSufix = strsuffixVal

                DSobj = New DataSet
                DSobj.DataSetName = "Table"
                DSobj.Tables.Add("SeqCreator")

                dColumnaddHead = DSobj.Tables(0).Columns
                With dColumnaddHead
                    .Add("Value", System.Type.GetType("System.String"))
                    .Add("ClientVal", System.Type.GetType("System.String"))
                    .Add("ErrMsg", System.Type.GetType("System.String"))
                End With
                'Rows
                dRow = DSobj.Tables(0).NewRow
                DSobj.Tables(0).Rows.Add(dRow)
                ' Branches match the other overload: at or under the maximum, or with a maximum of
                ' 0, the value is returned; above the maximum, ErrMsg is set and both value
                ' columns are left empty.
                If (CInt(NextVal) <= IntMax) Then
                    With DSobj.Tables(0).Rows(0)
                        .Item("Value") = strPrefix & MyValue & strSufix
                        .Item("ClientVal") = MyValue
                        .Item("ErrMsg") = ""
                    End With
                ElseIf IntMax = 0 Then
                    With DSobj.Tables(0).Rows(0)
                        .Item("Value") = strPrefix & MyValue & strSufix
                        .Item("ClientVal") = MyValue
                        .Item("ErrMsg") = ""
                    End With
                ElseIf CInt(NextVal) > IntMax Then
                    With DSobj.Tables(0).Rows(0)
                        .Item("Value") = ""
                        .Item("ClientVal") = ""
                        .Item("ErrMsg") = "Maximum Value Exceeded"
                    End With
                Else
                    With DSobj.Tables(0).Rows(0)
                        .Item("Value") = strPrefix & FnFormatValue(CollSeqDetails.Item(11), CollSeqDetails.Item(0).Item("currentval")) & strSufix
                        .Item("ClientVal") = MyValue
                        .Item("ErrMsg") = ""
                    End With
                End If
                strPrefix = ""
                strSufix = ""
                Return DSobj.GetXml

            Catch ex As Exception
                Throw
            Finally
                colResult = Nothing
            End Try
        End Function
        ''' <summary>
        ''' Sends eleven settings to SeqInit_Initialize over the TTDefault connection type and
        ''' returns the procedure's result as Int16. The Int16 parameters limit the initial value,
        ''' increment and maximum to that range before any call is made.
        ''' </summary>
        Public Function InitializeSeqProperties(ByVal UniqueId As String, ByVal strPurpose As String, ByVal intInitalVal As Int16, ByVal intIncrement As Int16, ByVal intMaximum As Int16, ByVal strPrefix As String, ByVal strSufix As String, ByVal strYear As String, Optional ByVal strMonth As String = "", Optional ByVal Location As String = "", Optional ByVal CurrentVal As Integer = 0, Optional ByVal intFormatDigit As Integer = 0) As Int16
            '**********************************************************************************************
            'Purpose    : Initializes the next value based on the values passed 
            '**********************************************************************************************
            Try
                strUniqueId = UniqueId
                ' Values are added in the same order as the names in ColType below, so adding or
                ' moving a setting means changing both lists at the same position.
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
                colparam.Add(intFormatDigit)

                Dim ColType As New Collection

                ColType.Add("@Purpose")
                ColType.Add("@Initialval")
                ColType.Add("@IncBy")
                ColType.Add("@Maximum")
                ColType.Add("@Prefix")
                ColType.Add("@Sufix")
                ColType.Add("@PresentYear")
                ColType.Add("@PresentMonth")
                ColType.Add("@Location")
                ColType.Add("@CurrentVal")
                ' intFormatDigit is sent as @FormatDigit, and GetNextValue reads the stored width
                ' back by column position.
                ColType.Add("@FormatDigit")


                ' The Short return type converts the procedure's result, so a result out of Int16
                ' range raises an error.
                Return objDB.FuncExecuteSP(UniqueId, "SeqInit_Initialize", ColType, colparam, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtCnnType.TTDefault)


            Catch ex As Exception
                InitializeSeqProperties = 0
                Throw
            Finally

            End Try
        End Function
        ''' <summary>
        ''' Runs the same procedure as GetCurrentValue with the same parameters and returns its XML.
        ''' It uses local collections, so it leaves the colparam field untouched.
        ''' </summary>
        Public Function GetSeqProperties(ByVal UniqueId As String, ByVal strPurpose As String, Optional ByVal strLocation As String = "") As String
            '**********************************************************************************************
            'Purpose    : Gets the Seq Properties 
            '**********************************************************************************************
            'get the values from db.

            Try
                strUniqueId = UniqueId
                Dim colPar As New Collection
                colPar.Add(strPurpose)
                colPar.Add(strLocation)


                Dim colType As New Collection
                colType.Add("@Purpose")
                colType.Add("@Location")

                Return objDB.FuncSPRtnDS(UniqueId, "SeqInit_GetCurrentValue", colType, colPar).GetXml

            Catch ex As Exception
                Throw
            Finally
                colResult = Nothing
            End Try
        End Function
        ''' <summary>
        ''' Sends eight settings to SeqInit_Update over the TTKnownTransactions connection type.
        ''' Unlike the initialise call, it sends no location, current value or format width.
        ''' </summary>
        Public Function ChangeSeqProperties(ByVal UniqueId As String, ByVal strPurpose As String, ByVal intInitalVal As Int16, ByVal intIncrement As Int16, ByVal intMaximum As Int16, ByVal strPrefix As String, ByVal strSufix As String, ByVal strYear As String, Optional ByVal strMonth As String = "") As Int16
            '**********************************************************************************************
            'Purpose    : Changes Seq properties 
            '**********************************************************************************************
            Try
                strUniqueId = UniqueId

                ' Value order must match the eight names added to ColType, because the two
                ' collections are paired by position.
                colparam = New Collection
                colparam.Add(strPurpose)
                colparam.Add(intInitalVal)
                colparam.Add(intIncrement)
                colparam.Add(intMaximum)
                colparam.Add(strPrefix)
                colparam.Add(strSufix)
                colparam.Add(strYear)
                colparam.Add(strMonth)

                Dim ColType As New Collection

                ColType.Add("@Purpose")
                ColType.Add("@Initialval")
                ColType.Add("@IncBy")
                ColType.Add("@Maximum")
                ColType.Add("@Prefix")
                ColType.Add("@Sufix")
                ColType.Add("@PresentYear")
                ColType.Add("@PresentMonth")

                Return objDB.FuncExecuteSP(UniqueId, "SeqInit_Update", ColType, colparam, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtCnnType.TTKnownTransactions)

            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Sends a value to SeqInit_SetNextVal_FRW for a purpose and location and returns the
        ''' resulting DataSet as XML. GetNextValue calls only SeqInit_GetCurrentValue, so storing a
        ''' value depends on this call.
        ''' </summary>
        Public Function SetNextValue(ByVal UniqueId As String, ByVal Value As String, ByVal strPurpose As String, ByVal ErrMsg As String, Optional ByVal StrLocation As String = "") As String
            '**********************************************************************************************
            'Purpose    : After getting the seq value from db call the sp to inc the value 
            '**********************************************************************************************
            Try
                strUniqueId = UniqueId

                Dim ColType As New Collection
                ' This local DataSet hides the DSobj field, so the field keeps whatever
                ' GetNextValue last left in it.
                Dim DSobj As New DataSet

                colparam = New Collection
                ColType.Add("@NVal")
                ColType.Add("@Purpose")
                ColType.Add("@Location")
                colparam.Add(Value)
                colparam.Add(strPurpose)
                colparam.Add(StrLocation)

                DSobj = objDB.FuncSPRtnDS(UniqueId, "SeqInit_SetNextVal_FRW", ColType, colparam)

                Return DSobj.GetXml

            Catch ex As Exception
                Throw
            Finally
                ' Clears the shared parameter collection whether the call succeeds or fails.
                colparam = Nothing
            End Try
        End Function
        ''' <summary>
        ''' Pads a number with leading zeros to a minimum width; a width of 0 returns the plain
        ''' number.
        ''' </summary>
        Private Function FnFormatValue(ByVal intFormatDigit As Integer, ByVal intActualVal As Integer) As String
            Try
                Dim intLoop As Integer

                Dim strVal As String
                strVal = ""
                If intFormatDigit = 0 Then
                    Return CStr(intActualVal)
                Else
                    ' Builds a custom numeric format made of intFormatDigit zeros, for example
                    ' "0000" for a width of 4.
                    For intLoop = 0 To intFormatDigit - 1
                        strVal = strVal & "0"
                    Next
                    ' With "0000", 7 becomes "0007", while 12345 stays "12345" because a zero
                    ' pattern sets only a minimum number of digits and never cuts digits off.
                    Return Format(intActualVal, strVal)
                End If
            Catch ex As Exception
                Throw
            End Try
        End Function
    End Class

End Namespace
