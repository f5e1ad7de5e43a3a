' Converts between an XML message string made of a HEADER section, a DETAIL section and an ERRMSG
' section, and DataSets or arrays of Collection objects, in both directions. The parse overloads
' cut the sections apart by character position using InStr and Mid$. Each piece is then read into
' a DataSet or walked element by element through an XmlDocument. The build overloads concatenate
' the pieces back in HEADER, DETAIL, ERRMSG order. Parse results, the document and the loop
' counters live in instance fields that every call overwrites, so calls on one instance must not
' overlap. Other members append typed entries under ERRMSG, turn those entries into display text,
' read or replace one tag's content, and fill a resource message's "|" slots with field captions.
Option Strict Off
Option Explicit On

Imports System.Xml
Imports System.Text
Imports System.IO
Imports System.Data
Imports System.Xml.XPath
Imports System.DirectoryServices
Imports LORDETRA.FRW.TTDeveloper

Namespace TTXMLMessage
    Public Class clsXMLMessage
        Dim objErr As New TTErrorHandler.ErrorHandler
        ''' <summary>
        ''' Used only by FnGetMsg, to fetch the raw message text for an ID and language.
        ''' </summary>
        Dim objTdll As New StrManip

        ''' <summary>
        ''' Working state shared by the parse and build methods; each method assigns these before
        ''' reading them, so nothing is meant to carry over from one call to the next.
        ''' </summary>
        Dim dsXML As DataSet
        Dim strXMLHeader As String
        Dim strXMLTable As String
        Dim strXMLError As String
        Dim elemList As XmlNodeList
        Dim xmlDoc As XmlDocument
        Dim root As XmlElement
        ''' <summary>
        ''' The loop indices are fields rather than locals, so every For loop in the class that uses
        ''' i or j writes these same two variables.
        ''' </summary>
        Dim i, j As Integer
        ''' <summary>
        ''' Running suffix for Collection keys, restarted at 1 for each detail section.
        ''' </summary>
        Dim k As Integer


        ''' <summary>
        ''' Puts the header into dsXML through schema inference, then adds a "TABLE" table holding
        ''' one row for each DETAIL child element and one column for each of that element's
        ''' children.
        ''' </summary>
        Public Function FuncGetXMLString(ByVal strXMLString As String) As DataSet
            Try
                Dim dr As DataRow
                Dim dt As DataTable
                dsXML = New DataSet
                xmlDoc = New XmlDocument()
                ' Keeps LoadXml from resolving external resources such as DTDs.
                xmlDoc.XmlResolver = Nothing
                ' InStr is 1-based and "</HEADER>" is 9 characters, so adding 8 makes the length
                ' end on its closing ">". For example, "</HEADER>" at position 17 gives a length
                ' of 25, the last character of the tag. Without the tag, InStr returns 0 and only
                ' 8 characters are taken.
                strXMLHeader = Mid$(strXMLString, 1, (InStr(strXMLString, "</HEADER>")) + 8)
                ' Takes everything from "<DETAIL>" to the end, so in this overload the input must
                ' end with the DETAIL section; LoadXml accepts one root element only. Mid$ rejects
                ' a start of 0, so "<DETAIL>" must be present.
                strXMLTable = Mid$(strXMLString, InStr(strXMLString, "<DETAIL>"), Len(strXMLString))
                Dim stream As New StringReader(strXMLHeader)
                ' XmlReadMode.Auto infers tables and columns from the header's element structure,
                ' since no schema is loaded first.
                dsXML.ReadXml(stream, XmlReadMode.Auto)

                ' The detail rows go into their own table named "TABLE", next to whatever tables
                ' inference made from the header.
                dt = dsXML.Tables.Add("TABLE")
                xmlDoc.LoadXml(strXMLTable)
                root = xmlDoc.DocumentElement
                elemList = root.ChildNodes
                ' Column names come from the first detail row only. Later rows are filled by child
                ' position, so every row must have the same children in the same order; a row with
                ' extra children indexes past the last column and throws.
                For j = 0 To elemList.Item(0).ChildNodes.Count - 1
                    dt.Columns.Add(elemList.Item(0).ChildNodes.Item(j).Name)
                Next

                For i = 0 To elemList.Count - 1
                    dr = dt.NewRow
                    dt.Rows.Add(dr)
                    For j = 0 To elemList.Item(i).ChildNodes.Count - 1
                        ' Rows.Item(i) is the row just added, because rows are appended to a fresh
                        ' table in the same order as i.
                        dt.Rows.Item(i).Item(j) = elemList.Item(i).ChildNodes.Item(j).InnerText
                    Next

                Next
                Return dsXML
            Catch ex As Exception
                ' Bare Throw rethrows with the original stack trace; every method in the class
                ' handles errors this way.
                Throw
            End Try
        End Function

        'Header and Detail sections returned as Datasets and Message section as string
        Public Function FuncGetXMLString(ByVal strXMLString As String, ByRef dsHdr As DataSet, ByRef dsTable As DataSet, ByRef StrErrMsg As String)
            ' Returns the header and the detail each as a DataSet, and hands the ERRMSG section
            ' back as unparsed markup.
            Try

                dsHdr = New DataSet
                dsTable = New DataSet
                xmlDoc = New XmlDocument()


                strXMLHeader = Mid$(strXMLString, 1, (InStr(strXMLString, "</HEADER>")) + 8)
                ' The length is the position of "</DETAIL>", minus the header length, plus 8. That
                ' equals the DETAIL span only when "<DETAIL>" comes straight after the header. For
                ' example, a 25-character header, "<DETAIL>" at 26 and "</DETAIL>" at 60 give a
                ' length of 43, covering characters 26 to 68, which ends on the closing ">".
                strXMLTable = Mid$(strXMLString, InStr(strXMLString, "<DETAIL>"), (InStr(strXMLString, "</DETAIL>") - Len(strXMLHeader)) + 8)
                ' Everything from "<ERRMSG>" to the end of the input becomes the message text. The
                ' tag must be present, because Mid$ rejects a start of 0.
                strXMLError = Mid$(strXMLString, InStr(strXMLString, "<ERRMSG>"), Len(strXMLString))


                Dim stream As New StringReader(strXMLHeader)
                dsHdr.ReadXml(stream, XmlReadMode.Auto)

                stream = New StringReader(strXMLTable)
                dsTable.ReadXml(stream, XmlReadMode.Auto)

                ' The caller gets raw markup here, not parsed text.
                StrErrMsg = strXMLError
            Catch ex As Exception
                Throw
            End Try
        End Function

        'Both Header and Detail sections returned as Collection Array 
        Public Function FuncGetXMLString(ByVal strXMLString As String, ByRef colHdr() As Collection, ByRef colTable() As Collection, ByRef StrErrMsg As String)
            ' Turns each header child into a Collection keyed "InnerText", "Name" and "OuterXml".
            ' Flattens each detail row's children into one Collection per row.
            Try
                xmlDoc = New XmlDocument()
                xmlDoc.XmlResolver = Nothing
                strXMLHeader = Mid$(strXMLString, 1, (InStr(strXMLString, "</HEADER>")) + 8)
                strXMLTable = Mid$(strXMLString, InStr(strXMLString, "<DETAIL>"), (InStr(strXMLString, "</DETAIL>") - Len(strXMLHeader)) + 8)
                strXMLError = Mid$(strXMLString, InStr(strXMLString, "<ERRMSG>"), Len(strXMLString))

                xmlDoc.LoadXml(strXMLHeader)
                root = xmlDoc.DocumentElement
                elemList = root.ChildNodes
                ' Upper bound Count - 1 gives exactly one slot per header child; a header with no
                ' children yields an empty array.
                ReDim colHdr(elemList.Count - 1)
                For i = 0 To elemList.Count - 1
                    colHdr(i) = New Collection
                    colHdr(i).Add(elemList.Item(i).InnerText, "InnerText")
                    colHdr(i).Add(elemList.Item(i).Name, "Name")
                    colHdr(i).Add(elemList.Item(i).OuterXml, "OuterXml")
                Next

                xmlDoc.LoadXml(strXMLTable)
                root = xmlDoc.DocumentElement
                elemList = root.ChildNodes
                ' Upper bound Count leaves one slot more than there are rows, and that last slot
                ' stays Nothing, so readers must stop one short of the array's end.
                ReDim colTable(elemList.Count)
                k = 1
                For i = 0 To elemList.Count - 1
                    colTable(i) = New Collection
                    For j = 0 To elemList.Item(i).ChildNodes.Count - 1
                        ' The key is the child name plus k, which keeps counting across rows, so
                        ' repeated names never collide; Collection.Add throws on a duplicate key.
                        ' For example, two rows each holding CODE and DESC get keys CODE1, DESC2
                        ' in row 0 and CODE3, DESC4 in row 1.
                        colTable(i).Add(elemList.Item(i).ChildNodes.Item(j).InnerText, elemList.Item(i).ChildNodes.Item(j).Name + CStr(k))
                        k = k + 1
                    Next
                Next

                StrErrMsg = strXMLError
            Catch ex As Exception
                Throw
            End Try
        End Function

        'Function overloading to get Table as DataSet
        Public Function FuncGetXMLString(ByVal strXMLString As String, ByRef colHdr() As Collection, ByRef dsTable As DataSet, ByRef StrErrMsg As String, Optional ByVal detXMLSchema As String = "")
            ' Reads the detail into a DataSet, optionally shaped by a caller-supplied XSD, and
            ' returns the header as the same keyed Collection array as the collection overload.
            Try
                dsTable = New DataSet
                xmlDoc = New XmlDocument()
                xmlDoc.XmlResolver = Nothing
                strXMLHeader = Mid$(strXMLString, 1, (InStr(strXMLString, "</HEADER>")) + 8)
                strXMLTable = Mid$(strXMLString, InStr(strXMLString, "<DETAIL>"), (InStr(strXMLString, "</DETAIL>") - Len(strXMLHeader)) + 8)

                strXMLError = Mid$(strXMLString, InStr(strXMLString, "<ERRMSG>"), Len(strXMLString))
                ' An empty or all-blank schema leaves ReadXml to infer structure. Otherwise the
                ' XSD fixes tables, columns and types before the data is read.
                If detXMLSchema.Trim = "" Then
                Else
                    Dim streamxsd As StringReader
                    streamxsd = New StringReader(detXMLSchema)
                    dsTable.ReadXmlSchema(streamxsd)
                End If

                Dim stream As StringReader
                stream = New StringReader(strXMLTable)
                dsTable.ReadXml(stream, XmlReadMode.Auto)


                ' The header is parsed only after the detail has been read, so a malformed header
                ' throws after dsTable is already filled.
                xmlDoc.LoadXml(strXMLHeader)
                root = xmlDoc.DocumentElement
                elemList = root.ChildNodes
                ReDim colHdr(elemList.Count - 1)
                For i = 0 To elemList.Count - 1
                    colHdr(i) = New Collection
                    colHdr(i).Add(elemList.Item(i).InnerText, "InnerText")
                    colHdr(i).Add(elemList.Item(i).Name, "Name")
                    colHdr(i).Add(elemList.Item(i).OuterXml, "OuterXml")
                Next


                StrErrMsg = strXMLError
            Catch ex As Exception
                Throw
            End Try
        End Function

        'Function overloading for Dataset and collection array
        Public Function FuncGetXMLString(ByVal strXMLString As String, ByRef dsHdr As DataSet, ByRef colTable() As Collection, ByRef StrErrMsg As String)
            ' Mirrors the collection overload, except that the header is returned as an inferred
            ' DataSet; colTable again gets one trailing Nothing slot.
            Try

                dsHdr = New DataSet
                xmlDoc = New XmlDocument()
                xmlDoc.XmlResolver = Nothing


                strXMLHeader = Mid$(strXMLString, 1, (InStr(strXMLString, "</HEADER>")) + 8)
                strXMLTable = Mid$(strXMLString, InStr(strXMLString, "<DETAIL>"), (InStr(strXMLString, "</DETAIL>") - Len(strXMLHeader)) + 8)

                strXMLError = Mid$(strXMLString, InStr(strXMLString, "<ERRMSG>"), Len(strXMLString))


                Dim stream As New StringReader(strXMLHeader)
                dsHdr.ReadXml(stream, XmlReadMode.Auto)


                xmlDoc.LoadXml(strXMLTable)
                root = xmlDoc.DocumentElement
                elemList = root.ChildNodes
                ReDim colTable(elemList.Count)
                k = 1
                For i = 0 To elemList.Count - 1
                    colTable(i) = New Collection
                    For j = 0 To elemList.Item(i).ChildNodes.Count - 1
                        colTable(i).Add(elemList.Item(i).ChildNodes.Item(j).InnerText, elemList.Item(i).ChildNodes.Item(j).Name + CStr(k))
                        k = k + 1
                    Next
                Next

                StrErrMsg = strXMLError
            Catch ex As Exception
                Throw
            End Try
        End Function

        'Returns XML string with Header and Detail section from the DataSet passed
        Public Function FuncSetXMLString(ByVal dsXML As DataSet) As String
            ' Rebuilds a HEADER plus DETAIL string from a DataSet shaped like the one the first
            ' parse overload returns, with no ERRMSG section.
            Try
                Dim StrOut As New StringBuilder
                Dim stream As New StringWriter(StrOut)
                Dim xmlStr, xmlHdrStr, xmlTableChildStr As String
                Dim TableLen As Integer

                Dim strTmp As String


                dsXML.WriteXml(stream)
                xmlStr = stream.ToString
                ' Starting at character 13 drops the first 12 characters of the WriteXml output;
                ' for example, "<NewDataSet>" is exactly 12. strTmp is then the header tables'
                ' text up to the first "<TABLE>".
                strTmp = Mid$(xmlStr, 13, InStr(xmlStr, "<TABLE>") - 13)
                TableLen = Len(xmlStr) - Len(strTmp)
                ' TableLen runs past the end of xmlStr, and Mid$ clamps to the string's length, so
                ' this takes everything from "<TABLE>" onward.
                xmlTableChildStr = Mid$(xmlStr, InStr(xmlStr, "<TABLE>"), TableLen)
                ' Drops the final 14 characters. Together with the 12 skipped above, this depends
                ' on the root text WriteXml emits having fixed lengths, so the DataSet's name must
                ' keep them.
                xmlTableChildStr = Mid$(xmlTableChildStr, 1, Len(xmlTableChildStr) - 14)
                ' The TABLE rows are wrapped in DETAIL and placed after the header text, matching
                ' the layout the parse overloads expect.
                xmlHdrStr = strTmp & "<DETAIL>" & xmlTableChildStr & "</DETAIL>"


                Return xmlHdrStr

            Catch ex As Exception
                Throw
            End Try
        End Function

        'Returns XML string with Header, Detail and Message section from the DataSets passed
        Public Function FuncSetXMLString(ByVal dsHdr As DataSet, ByVal dsTable As DataSet, ByVal StrErrMsg As String) As String
            ' Concatenates the full WriteXml output of each DataSet with the message text; each
            ' section's root tag is its DataSet's name, so header and detail tags come from
            ' DataSetName.
            Try
                Dim StrOut As New StringBuilder
                Dim stream As StringWriter
                Dim xmlStr As String

                stream = New StringWriter(StrOut)
                dsHdr.WriteXml(stream)
                strXMLHeader = stream.ToString

                ' A fresh builder and writer keep the header text out of the detail string.
                StrOut = New StringBuilder
                stream = New StringWriter(StrOut)
                dsTable.WriteXml(stream)
                strXMLTable = stream.ToString

                xmlStr = strXMLHeader & strXMLTable & StrErrMsg


                Return xmlStr

            Catch ex As Exception
                Throw
            End Try
        End Function


        ''' <summary>
        ''' Writes each item as an element named by its "Name" key with its "InnerText" key as
        ''' content. Values are inserted unescaped, so they must already be valid XML text.
        ''' </summary>
        Private Function FuncSetXMLString(ByVal colHdr() As Collection, ByVal colTable() As Collection, ByVal StrErrMsg As String) As String
            Try
                Dim xmlStr As String
                strXMLHeader = ""
                strXMLTable = ""

                ' The loop starts at index 1, so element 0 of each array is not written.
                For i = 1 To colHdr.Length - 1
                    strXMLHeader = strXMLHeader + "<" + colHdr(i).Item("Name") + ">" + colHdr(i).Item("InnerText") + "</" + colHdr(i).Item("Name") + ">"
                Next

                strXMLHeader = "<HEADER>" & strXMLHeader & "</HEADER>"

                For i = 1 To colTable.Length - 1
                    strXMLTable = strXMLTable + "<" + colTable(i).Item("Name") + ">" + colTable(i).Item("InnerText") + "</" + colTable(i).Item("Name") + ">"
                Next

                strXMLTable = "<DETAIL>" & strXMLTable & "</DETAIL>"
                xmlStr = strXMLHeader & strXMLTable & StrErrMsg


                Return xmlStr

            Catch ex As Exception
                Throw
            End Try
        End Function

        'Creating Xml string from Dataset and collection arry
        Public Function FuncSetXMLString(ByVal colHdr() As Collection, ByVal dsTable As DataSet, ByVal StrErrMsg As String) As String
            ' Builds the header from keyed Collections and the detail from the DataSet's WriteXml
            ' output, then appends the message text.
            Try
                Dim xmlStr As String
                Dim StrOut As New StringBuilder
                Dim stream As StringWriter
                strXMLHeader = ""
                strXMLTable = ""

                ' Runs from 0 to UBound, so every slot must hold a Collection with "Name" and
                ' "InnerText" keys, as the parse overloads produce.
                For i = 0 To UBound(colHdr)
                    strXMLHeader = strXMLHeader + "<" + colHdr(i).Item("Name") + ">" + colHdr(i).Item("InnerText") + "</" + colHdr(i).Item("Name") + ">"
                Next

                strXMLHeader = "<HEADER>" & strXMLHeader & "</HEADER>"


                stream = New StringWriter(StrOut)
                dsTable.WriteXml(stream)
                strXMLTable = stream.ToString


                xmlStr = strXMLHeader & strXMLTable & StrErrMsg


                Return xmlStr

            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Header from the DataSet's WriteXml output, detail from Collection items 1 onward; item 0
        ''' is not written.
        ''' </summary>
        Private Function FuncSetXMLString(ByVal dsHdr As DataSet, ByVal colTable() As Collection, ByVal StrErrMsg As String) As String
            Try
                Dim xmlStr As String
                Dim StrOut As New StringBuilder
                Dim stream As StringWriter
                strXMLHeader = ""
                strXMLTable = ""


                For i = 1 To colTable.Length - 1
                    strXMLTable = strXMLTable + "<" + colTable(i).Item("Name") + ">" + colTable(i).Item("InnerText") + "</" + colTable(i).Item("Name") + ">"
                Next

                strXMLTable = "<DETAIL>" & strXMLTable & "</DETAIL>"

                stream = New StringWriter(StrOut)
                dsHdr.WriteXml(stream)
                strXMLHeader = stream.ToString

                xmlStr = strXMLHeader & strXMLTable & StrErrMsg


                Return xmlStr

            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Adds one message entry to an ERRMSG document and returns the updated markup. For
        ''' example, "&lt;ERRMSG/&gt;" with type ERROR and ID E01 becomes
        ''' "&lt;ERRMSG&gt;&lt;ERROR&gt;&lt;ID&gt;E01&lt;/ID&gt;&lt;CTRLID /&gt;&lt;MSGVALUE
        ''' /&gt;&lt;/ERROR&gt;&lt;/ERRMSG&gt;". For a blank input nothing is assigned, so the
        ''' result is Nothing.
        ''' </summary>
        Public Function FuncAppendMessage(ByVal StrXML As String, ByVal StrMsgId As String, ByVal StrMsgType As String, Optional ByVal StrMsgValue As String = "", Optional ByVal StrCtrlId As String = "") As String
            Dim objDom As New XmlDocument
            Dim m_root As XmlElement
            Dim xPath As String
            Dim objErrNode As XmlNode
            Dim xmlStr As String
            Try

                If StrXML.Trim <> "" Then

                    objDom.XmlResolver = Nothing
                    objDom.LoadXml(StrXML)

                    m_root = objDom.DocumentElement
                    ' The absolute path requires the document root to be ERRMSG.
                    xPath = "/ERRMSG/" & StrMsgType
                    objErrNode = objDom.SelectSingleNode(xPath)

                    ' The first message of a type creates its group element; later calls find it
                    ' and add their entries beside the earlier ones.
                    If IsNothing(objErrNode) Then
                        objErrNode = objDom.SelectSingleNode("/ERRMSG")
                        FuncAddDomElement(objDom, objErrNode, StrMsgType)
                        objErrNode = objDom.SelectSingleNode(xPath)
                    End If
                    ' Entries of one type accumulate as repeated ID, CTRLID and MSGVALUE siblings
                    ' under the same group element.
                    FuncAddDomElement(objDom, objErrNode, "ID", StrMsgId)
                    ' CTRLID is always written, empty when not given, so each group holds as many
                    ' CTRLIDs as IDs; FuncGenMessage pairs them by position.
                    If StrCtrlId <> "" Then
                        FuncAddDomElement(objDom, objErrNode, "CTRLID", StrCtrlId)
                    Else
                        FuncAddDomElement(objDom, objErrNode, "CTRLID")
                    End If

                    If StrMsgValue <> "" Then
                        FuncAddDomElement(objDom, objErrNode, "MSGVALUE", StrMsgValue)
                    Else
                        FuncAddDomElement(objDom, objErrNode, "MSGVALUE")
                    End If

                    xmlStr = objDom.InnerXml

                    FuncAppendMessage = xmlStr

                End If

            Catch ex As Exception

                Throw

            End Try

        End Function

        ''' <summary>
        ''' Appends a new child named strName to the parent. An empty value leaves the element empty
        ''' rather than giving it a blank text node.
        ''' </summary>
        Private Function FuncAddDomElement(ByVal ObjDom As XmlDocument, ByVal objParentNode As XmlNode, ByVal strName As String, Optional ByVal strValue As String = "")
            Try

                Dim objDomEle As XmlElement

                objDomEle = ObjDom.CreateElement(strName)

                If strValue <> "" Then
                    objDomEle.InnerText = strValue
                End If

                objParentNode.AppendChild(objDomEle)


            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Turns the ERRMSG groups of an XMLMSG document into display text, one block per group.
        ''' For example, group ERROR with two IDs gives "ERROR", then a line "    - " plus the first
        ''' text, then a line "    - " plus the second text, followed by a blank line break.
        ''' </summary>
        Public Function FuncGenMessage(ByVal StrXML As String, ByVal StrXMLFile As String) As String
            Dim objDom As New XmlDocument

            Dim errNode As XmlNode

            Dim m_root As XmlElement

            Dim StrErrMsg As String

            Dim StrMessage As String
            Dim i As Integer
            Dim IDNodes As XmlNodeList
            Dim CtlNodes As XmlNodeList
            Dim IDtext As String
            Dim Ctltext As String
            Dim StrMsgType As String

            Try
                objDom.XmlResolver = Nothing
                objDom.LoadXml(StrXML)

                m_root = objDom.DocumentElement
                ' A root without children leaves the result unassigned, so Nothing is returned.
                If m_root.HasChildNodes Then

                    ' The absolute path requires the root to be XMLMSG with an ERRMSG child.
                    errNode = m_root.SelectSingleNode("/XMLMSG/ERRMSG")

                    For i = 0 To errNode.ChildNodes.Count - 1

                        StrMessage = ""
                        StrMsgType = ""
                        ' ID and CTRLID lists are read separately and matched by index, so each
                        ' group needs at least as many CTRLIDs as IDs.
                        IDNodes = errNode.ChildNodes(i).SelectNodes("ID")
                        CtlNodes = errNode.ChildNodes(i).SelectNodes("CTRLID")
                        For j = 0 To IDNodes.Count - 1
                            Ctltext = CtlNodes.Item(j).InnerText
                            IDtext = IDNodes.Item(j).InnerText
                            ' The type name heads the first ID of a group only.
                            If j = 0 Then
                                StrMsgType = IDNodes.Item(j).ParentNode.Name
                            Else
                                StrMsgType = ""
                            End If

                            If StrMessage = "" Then
                                ' StrMessage is empty only on the first ID, so the group name
                                ' appears once, on its own line, ahead of the entries.
                                StrMessage = StrMsgType & vbCrLf & "    - " & FuncRtnErrMsg(StrXMLFile, IDtext, Ctltext, StrMsgType)
                            Else
                                StrMessage = StrMessage & vbCrLf & StrMsgType & "    - " & FuncRtnErrMsg(StrXMLFile, IDtext, Ctltext, StrMsgType)
                            End If
                        Next

                        ' Adding to an unassigned string treats it as empty under these option
                        ' settings, so the first block needs no special case.
                        StrErrMsg = StrErrMsg + StrMessage + vbCrLf
                    Next
                    FuncGenMessage = StrErrMsg
                End If

            Catch ex As Exception
                Throw
            End Try

        End Function

        ''' <summary>
        ''' Loads the description file given by path or URI and returns the text of the first child
        ''' of the first element named after the message ID.
        ''' </summary>
        Private Function FuncRtnErrMsg(ByVal StrErrFileXml As String, ByVal StrErrMsgid As String, ByVal StrctrlID As String, ByVal StrMsgType As String) As String
            Try
                Dim ErrDom As New XmlDocument

                Dim ErrRoot As XmlElement

                Dim StrErrMessage As String


                ErrDom.Load(StrErrFileXml)
                ErrRoot = ErrDom.DocumentElement
                If ErrRoot.HasChildNodes Then
                    ' The ID must be usable as an element name, and that element must exist with a
                    ' child; otherwise a null reference throws.
                    StrErrMessage = ErrRoot.GetElementsByTagName(StrErrMsgid).Item(0).FirstChild.InnerText
                    Return StrErrMessage
                Else
                    Return ""
                End If

            Catch ex As Exception
                Throw
            End Try
        End Function

        'function added on 20110307
        Shared Function SetTagValue(ByVal XMLStr As String, ByVal TagName As String, ByVal value As String) As String

            ' Replaces the content of the first element with the given tag name anywhere in the
            ' document and returns the whole document. The value is parsed as markup, so it must
            ' be well-formed; a missing tag throws.
            Dim ObjDom As New XmlDocument
            Dim ObjEle As XmlElement
            Dim strXML As String

            ObjDom.XmlResolver = Nothing
            ObjDom.LoadXml(XMLStr)

            ObjEle = ObjDom.GetElementsByTagName(TagName).Item(0)
            ObjEle.InnerXml = value

            strXML = ObjDom.InnerXml

            SetTagValue = strXML
        End Function

        'function added on 20110307
        Shared Function GetTagValue(ByVal Str As String, ByVal TagName As String) As String

            ' Returns the content of the first element with the given tag name, or an empty string
            ' when none exists.
            Dim ObjDom As New XmlDocument
            Dim ObjEleList As XmlNodeList

            ObjDom.XmlResolver = Nothing
            ObjDom.LoadXml(Str)

            ObjEleList = ObjDom.GetElementsByTagName(TagName)
            If ObjEleList.Count > 0 Then
                ' InnerXml returns child markup and escaped entities such as "&amp;", not plain
                ' text.
                GetTagValue = ObjEleList(0).InnerXml
            Else
                GetTagValue = ""
            End If
        End Function

        ''' <summary>
        ''' Fills the "|" slots of a message with the "|"-separated captions, alternating message
        ''' segment and caption. For example, captions "Name|Age" with message "Enter|and|." give
        ''' "Enter Name and Age.".
        ''' </summary>
        Public Shared Function FnAssgnMsgParam(ByVal StrCaption As String, ByVal StrMsg As String) As String
            Dim StrTmp As String
            Dim i As Integer
            Dim ParamArr() As String
            Dim CaptionArr() As String
            Try

                ' The five-character prefix travels through the loop and is removed again, along
                ' with its space, when the first four characters are cut and the rest trimmed.
                StrMsg = "TEST " & StrMsg

                ParamArr = StrMsg.Split("|")
                CaptionArr = StrCaption.Split("|")

                ' The message needs at least one more segment than there are captions, or
                ' ParamArr(i) runs out of range.
                For i = 0 To CaptionArr.Length - 1
                    If StrTmp = "" Then
                        StrTmp = ParamArr(i) & " " & CaptionArr(i)
                    Else
                        StrTmp = StrTmp & " " & ParamArr(i) & " " & CaptionArr(i)
                    End If
                Next

                ' After the loop i equals the caption count, so this appends the segment that
                ' follows the last caption.
                StrTmp = StrTmp & ParamArr(i)

                ' Trim also removes any spaces left at the end.
                StrTmp = Mid(StrTmp, 5, Len(StrTmp) - 4).Trim
                FnAssgnMsgParam = StrTmp
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' StrErrFileXml is parsed as XML text, not opened as a file. The result is the
        ''' PageCtlCaption of the DETAIL Table row whose PageCtlName equals the field name.
        ''' </summary>
        Public Shared Function FnReadCaption(ByVal StrErrFileXml As String,
                                             ByVal StrTblName As String,
                                             ByVal StrFieldName As String) As String

            Dim StrErrMessage As String
            Dim StrNodePath As String
            Dim i As Integer
            Dim ErrDom As New XmlDocument
            Dim CaptionNode As XmlNode
            Dim CaptionChildNodes As XmlNodeList

            Try

                ErrDom.XmlResolver = Nothing
                ErrDom.LoadXml(StrErrFileXml)
                ' The field name is placed inside single quotes, so it must not contain an
                ' apostrophe. A name with no matching row makes CaptionNode Nothing, and the next
                ' line throws.
                StrNodePath = "/DETAIL/Table[PageCtlName='" & StrFieldName & "']/PageCtlName"

                CaptionNode = ErrDom.SelectSingleNode(StrNodePath)
                CaptionChildNodes = CaptionNode.ParentNode.SelectNodes("PageCtlCaption")

                ' When a row has several captions, the last one wins; a row with none returns
                ' Nothing.
                For i = 0 To CaptionChildNodes.Count - 1
                    StrErrMessage = CaptionChildNodes.Item(i).InnerText
                Next

                Return StrErrMessage

            Catch ex As Exception
                Throw
            End Try

        End Function

        'Gets message string replacing parameters if any
        Public Function FnGetMsg(ByVal strMsgID As String, ByVal strLang As String,
                                 Optional ByVal strFldName As String = "",
                                 Optional ByVal strTblName As String = "",
                                 Optional ByVal strXMLCaption As String = ""
                                 ) As String
            ' Gets the message text for an ID and language. When field names are given, each
            ' "|"-separated name is looked up as a caption in strXMLCaption, and the captions are
            ' inserted into the message. For example, "txtName|txtAge" needs a message with two
            ' "|" separators.
            Try
                Dim i As Integer
                Dim MsgTxt As String
                Dim arrFldName() As String
                Dim strCaption As String

                MsgTxt = objTdll.FNReadResource(strMsgID, strLang, "MSG")

                If strFldName <> "" Then
                    arrFldName = strFldName.Split("|")

                    For i = 0 To arrFldName.Length - 1
                        ' strCaption starts unassigned, so the first caption gets no leading
                        ' separator and later ones are joined with "|".
                        If strCaption <> "" Then
                            strCaption = strCaption & "|" & FnReadCaption(strXMLCaption, strTblName, arrFldName(i))
                        Else
                            strCaption = FnReadCaption(strXMLCaption, strTblName, arrFldName(i))
                        End If
                    Next

                    MsgTxt = FnAssgnMsgParam(strCaption, MsgTxt)

                End If

                Return MsgTxt

            Catch ex As Exception
                Throw
            End Try
        End Function

    End Class
End Namespace
