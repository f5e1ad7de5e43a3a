Imports System.IO
Imports LORDETRA.FRW.TTXMLMessage

''' <summary>
''' Checks the XML message class, which splits a message made of HEADER, DETAIL and ERRMSG sections
''' into DataSets, Collections and an error string, and joins them back. FuncGetXMLString fills its
''' ByRef outputs according to the types passed, and the matching FuncSetXMLString rebuilds the
''' text, so reading then writing should keep header values, rows and the error section. Other tests
''' cover appending error entries, rendering them through a message file, and reading and setting
''' tags and captions.
''' </summary>
Public Class XmlMessageTests
    Private Const Header As String = "<HEADER><SCRID>S1</SCRID><USER>alice</USER></HEADER>"
    Private Const Detail As String = "<DETAIL><ROW><CODE>1</CODE><NAME>One</NAME></ROW><ROW><CODE>2</CODE><NAME>Two</NAME></ROW></DETAIL>"
    Private Const Errors As String = "<ERRMSG><ERROR><ID>E1</ID></ERROR></ERRMSG>"
    ''' <summary>
    ''' Message joins the three sections with no root; the counts below depend on the two DETAIL
    ''' rows and the single error.
    ''' </summary>
    Private Const Message As String = Header & Detail & Errors
    Private ReadOnly msg As New clsXMLMessage

    <Fact>
    Public Sub AMessageWithoutErrorsIsReadIntoOneDataSetAndWrittenBack()
        ' Without an ERRMSG section, the one-DataSet overload returns the header as HEADER and the
        ' detail rows under TABLE rather than under ROW.
        Dim ds = msg.FuncGetXMLString(Header & Detail)
        Assert.Equal("alice", CStr(ds.Tables("HEADER").Rows(0)("USER")))
        Assert.Equal(2, ds.Tables("TABLE").Rows.Count)
        Assert.Equal("Two", CStr(ds.Tables("TABLE").Rows(1)("NAME")))
        ' Writing and reading back must keep both the header and the detail values.
        Dim again = msg.FuncGetXMLString(msg.FuncSetXMLString(ds))
        Assert.Equal("S1", CStr(again.Tables("HEADER").Rows(0)("SCRID")))
        Assert.Equal("One", CStr(again.Tables("TABLE").Rows(0)("NAME")))
    End Sub

    <Fact>
    Public Sub AMessageIsReadIntoDataSetsAndWrittenBack()
        Dim dsHdr As DataSet = Nothing, dsTable As DataSet = Nothing, strErr As String = Nothing
        ' This ByRef overload keeps ROW as the table name and returns the ERRMSG section verbatim.
        msg.FuncGetXMLString(Message, dsHdr, dsTable, strErr)
        Assert.Equal("alice", CStr(dsHdr.Tables("HEADER").Rows(0)("USER")))
        Assert.Equal(2, dsTable.Tables("ROW").Rows.Count)
        Assert.Equal(Errors, strErr)
        Dim written = msg.FuncSetXMLString(dsHdr, dsTable, strErr)
        Assert.Contains("<USER>alice</USER>", written)
        Assert.Contains("<NAME>Two</NAME>", written)
        ' The error section is written last.
        Assert.EndsWith(Errors, written)
    End Sub

    <Fact>
    Public Sub AMessageIsReadIntoCollections()
        Dim colHdr() As Collection = Nothing, colTable() As Collection = Nothing, strErr As String = Nothing
        ' Each header field becomes a Collection with Name and InnerText; each detail row becomes
        ' a Collection keyed by element name plus an index counted across rows, so the second
        ' row's NAME is NAME4, and index 2, past the two rows, holds Nothing.
        msg.FuncGetXMLString(Message, colHdr, colTable, strErr)
        Assert.Equal(2, colHdr.Length)
        Assert.Equal("USER", CStr(colHdr(1)("Name")))
        Assert.Equal("alice", CStr(colHdr(1)("InnerText")))
        Assert.Equal(2, colTable(0).Count)
        Assert.Equal("1", CStr(colTable(0)("CODE1")))
        Assert.Equal("Two", CStr(colTable(1)("NAME4")))
        Assert.Null(colTable(2))
        Dim dsHdr As DataSet = Nothing
        ' Outputs can be mixed, with a DataSet for the header and Collections for the rows.
        msg.FuncGetXMLString(Message, dsHdr, colTable, strErr)
        Assert.Equal("S1", CStr(dsHdr.Tables("HEADER").Rows(0)("SCRID")))
        Assert.Equal("1", CStr(colTable(0)("CODE1")))
        Assert.Equal(Errors, strErr)
    End Sub

    <Fact>
    Public Sub AMessageIsReadIntoCollectionsAndADataSetAndWrittenBack()
        Dim colHdr() As Collection = Nothing, dsTable As DataSet = Nothing, strErr As String = Nothing
        msg.FuncGetXMLString(Message, colHdr, dsTable, strErr)
        ' Without a schema the detail columns are read as String.
        Assert.Equal(GetType(String), dsTable.Tables("ROW").Columns("CODE").DataType)
        Dim written = msg.FuncSetXMLString(colHdr, dsTable, strErr)
        ' Writing from Collections reproduces the header text exactly.
        Assert.StartsWith(Header, written)
        Dim schema = "<xs:schema id='DETAIL' xmlns:xs='http://www.w3.org/2001/XMLSchema' xmlns:msdata='urn:schemas-microsoft-com:xml-msdata'>" &
                     "<xs:element name='DETAIL' msdata:IsDataSet='true'><xs:complexType><xs:choice maxOccurs='unbounded'><xs:element name='ROW'><xs:complexType><xs:sequence>" &
                     "<xs:element name='CODE' type='xs:int' minOccurs='0' /><xs:element name='NAME' type='xs:string' minOccurs='0' />" &
                     "</xs:sequence></xs:complexType></xs:element></xs:choice></xs:complexType></xs:element></xs:schema>"
        ' The optional schema types CODE as an integer, so the row values come back as Integer.
        msg.FuncGetXMLString(written, colHdr, dsTable, strErr, schema)
        Assert.Equal(GetType(Integer), dsTable.Tables("ROW").Columns("CODE").DataType)
        Assert.Equal(2, CInt(dsTable.Tables("ROW").Rows(1)("CODE")))
        Assert.Equal("alice", CStr(colHdr(1)("InnerText")))
        Assert.Equal(Errors, strErr)
    End Sub

    <Fact>
    Public Sub MessagesAreAppendedAndGeneratedFromAMessageFile()
        ' Each append adds ID, CTRLID and MSGVALUE inside the existing element of the given type
        ' rather than a new one, writing empty elements for omitted arguments.
        Dim xml = msg.FuncAppendMessage("<ERRMSG></ERRMSG>", "E1", "ERROR", , "txtName")
        Assert.Equal("<ERRMSG><ERROR><ID>E1</ID><CTRLID>txtName</CTRLID><MSGVALUE /></ERROR></ERRMSG>", xml)
        xml = msg.FuncAppendMessage(xml, "E2", "ERROR", "9")
        Assert.Equal("<ERRMSG><ERROR><ID>E1</ID><CTRLID>txtName</CTRLID><MSGVALUE /><ID>E2</ID><CTRLID /><MSGVALUE>9</MSGVALUE></ERROR></ERRMSG>", xml)
        Dim file = Path.Combine(Path.GetTempPath(), NewKey("msg") & ".xml")
        xml = msg.FuncAppendMessage(xml, "E3", "ERROR")
        IO.File.WriteAllText(file, "<MESSAGES><E1><TEXT>Name is required</TEXT></E1><E2><TEXT>Amount is too large</TEXT></E2><E3><TEXT>Account is closed</TEXT></E3></MESSAGES>")
        ' FuncGenMessage looks up each ID in the message file as an element of that name and lists
        ' its TEXT under the type heading, each entry indented by four spaces and a dash and ended
        ' with CRLF.
        Assert.Equal("ERROR" & vbCrLf & "    - Name is required" & vbCrLf & "    - Amount is too large" & vbCrLf & "    - Account is closed" & vbCrLf,
                     msg.FuncGenMessage("<XMLMSG>" & xml & "</XMLMSG>", file))
    End Sub

    <Fact>
    Public Sub TagsAreReadAndSet()
        ' SetTagValue replaces only the first A and inserts the value as markup, not as escaped
        ' text.
        Dim xml = clsXMLMessage.SetTagValue("<R><A>1</A><A>2</A></R>", "A", "<B>x</B>")
        Assert.Equal("<R><A><B>x</B></A><A>2</A></R>", xml)
        ' GetTagValue returns the inner XML of the first match, or an empty string when the tag is
        ' absent.
        Assert.Equal("<B>x</B>", clsXMLMessage.GetTagValue(xml, "A"))
        Assert.Equal("", clsXMLMessage.GetTagValue(xml, "C"))
    End Sub

    <Fact>
    Public Sub CaptionsAreReadAndPlacedInMessages()
        Dim captions = "<DETAIL><Table><PageCtlName>Code</PageCtlName><PageCtlCaption>Branch Code</PageCtlCaption></Table></DETAIL>"
        Assert.Equal("Branch Code", clsXMLMessage.FnReadCaption(captions, "Table", "Code"))
        ' FnAssgnMsgParam splits the values and the template on pipes and interleaves them with
        ' single spaces, so "A|B" and "From|to|" give From, A, to, B.
        Assert.Equal("Branch Code is required", clsXMLMessage.FnAssgnMsgParam("Branch Code", "| is required"))
        Assert.Equal("From A to B", clsXMLMessage.FnAssgnMsgParam("A|B", "From|to|"))
    End Sub
End Class
