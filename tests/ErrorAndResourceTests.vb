Imports System.IO
Imports System.Xml.Linq
Imports LORDETRA.FRW.TTErrorHandler
Imports LORDETRA.FRW.TTDeveloper
Imports LORDETRA.FRW.TTXMLMessage

''' <summary>
''' Checks how the error handler chooses a message, its XML error log, and the resource lookups that
''' turn message numbers and control names into text. Describe raises each exception inside a Try,
''' so FuncErrDesc is always called with a caught exception and an optional message option. The log
''' test uses a fresh temp directory as application path, and the message tests fill placeholders
''' from the Captions XML.
''' </summary>
Public Class ErrorAndResourceTests
    ''' <summary>
    ''' Two caption rows keyed by PageCtlName supply the text for the CustName and Amount
    ''' placeholders.
    ''' </summary>
    Private Const Captions As String = "<DETAIL><Table><PageCtlName>CustName</PageCtlName><PageCtlCaption>Customer Name</PageCtlCaption></Table>" &
                                       "<Table><PageCtlName>Amount</PageCtlName><PageCtlCaption>Amount</PageCtlCaption></Table></DETAIL>"

    ''' <summary>Describes the exception that the action throws, from inside the Catch as callers do.</summary>
    Private Shared Sub Describe(ByVal handler As ErrorHandler, ByVal action As Action, ByVal ParamArray options As ErrorHandler.udtErrMsg())
        Try
            action()
        Catch ex As Exception
            ' With no option the handler's own default applies; otherwise only the first option is
            ' passed.
            If options.Length = 0 Then handler.FuncErrDesc(ex) Else handler.FuncErrDesc(ex, options(0))
        End Try
    End Sub

    <Fact>
    Public Sub FuncErrDescGivesTheDefaultOrTheResourceMessage()
        Dim divide As Action = Sub() Throw New DivideByZeroException("boom")
        Dim plain As New ErrorHandler
        ' DefaultErrMsg keeps the exception's own text, while the default path replaces it with a
        ' resource message and sets strErrType to Error.
        Describe(plain, divide, ErrorHandler.udtErrMsg.DefaultErrMsg)
        Assert.Equal("boom", plain.strErrMsg)
        Dim custom As New ErrorHandler
        Describe(custom, divide)
        Assert.Equal("A value was divided by zero.", custom.strErrMsg)
        Assert.Equal("Error", custom.strErrType)
        ' For this raised number the raised description is kept and strErrType is empty.
        Describe(custom, Sub() Err.Raise(60000, , "no entry"))
        Assert.Equal("no entry", custom.strErrMsg)
        Assert.Equal("", custom.strErrType)
    End Sub

    <Fact>
    Public Sub AStoredOptionOverridesOnlyTheDefaultArgument()
        Dim divide As Action = Sub() Throw New DivideByZeroException("boom")
        Dim stored As New ErrorHandler
        ' A stored PropErrMsgOption is used only when the caller passes no option; an explicit
        ' argument overrides the stored one.
        stored.PropErrMsgOption = ErrorHandler.udtErrMsg.DefaultErrMsg
        Describe(stored, divide)
        Assert.Equal("boom", stored.strErrMsg)
        Dim forced As New ErrorHandler
        forced.PropErrMsgOption = ErrorHandler.udtErrMsg.CustomisedErrMsg
        Describe(forced, divide, ErrorHandler.udtErrMsg.DefaultErrMsg)
        Assert.Equal("boom", forced.strErrMsg)
    End Sub

    <Fact>
    Public Sub FuncWriteErrLogWritesTheFirstRecordThenAppends()
        Dim dir = Path.Combine(Path.GetTempPath(), NewKey("log"))
        Directory.CreateDirectory(dir)
        Dim handler As New ErrorHandler
        handler.PropAppPath = dir
        handler.PropUserName = "alice"
        handler.FuncWriteErrLog(11, "first", "trace")
        ' Logging is off until PropLogErrOpt is set, so this first write creates no file.
        Assert.False(File.Exists(Path.Combine(dir, "TTErrors.xml")))
        handler.PropLogErrOpt = True
        ' The first logged write creates the file, and later ones append records named ErrorMsg1,
        ' ErrorMsg2 and so on, numbered from 1.
        handler.FuncWriteErrLog(11, "first", "trace")
        ' Markup characters in the description must be escaped on write and come back unchanged
        ' when the XML is loaded.
        handler.FuncWriteErrLog(13, "second <a> & b", "trace")
        handler.FuncWriteErrLog(17, "third", "trace")
        Dim log = XDocument.Load(Path.Combine(dir, "TTErrors.xml")).Root
        Assert.Equal("first", log.Element("ErrorMsg1").Element("ErrDescription").Value)
        Assert.Equal("alice", log.Element("ErrorMsg1").Element("UserName").Value)
        Assert.Equal("second <a> & b", log.Element("ErrorMsg2").Element("ErrDescription").Value)
        Assert.Equal("17", log.Element("ErrorMsg3").Element("ErrNumber").Value)
    End Sub

    <Fact>
    Public Sub GetErrMsgReadsTheMessageResource()
        ' GetErrMsg gives the resource text for a known number and the fallback for an unknown
        ' one; when an inner exception is passed, its message wins even for a known number.
        Assert.Equal("The record was saved.", TTException.GetErrMsg(1003, "fallback", "en-US"))
        Assert.Equal("fallback", TTException.GetErrMsg(9999, "fallback", "en-US"))
        Assert.Equal("inner", TTException.GetErrMsg(1003, "fallback", "en-US", New Exception("inner")))
    End Sub

    <Fact>
    Public Sub FNReadResourceReadsMessagesAndCaptionsInAnAllowedOrTheDefaultCulture()
        Dim strManip As New StrManip
        Dim before = Threading.Thread.CurrentThread.CurrentCulture
        ' fr-FR and de-DE both yield the default English text here, an unknown caption key gives
        ' Nothing, and the thread culture must be the same afterwards.
        Assert.Equal("No record was found.", strManip.FNReadResource("1004", "fr-FR", "MSG"))
        Assert.Equal("Account Number", strManip.FNReadResource("AccNo", "de-DE", "CAPTION"))
        Assert.Null(strManip.FNReadResource("Unknown", "en-US", "CAPTION"))
        Assert.Equal(before, Threading.Thread.CurrentThread.CurrentCulture)
    End Sub

    <Fact>
    Public Sub FnGetMsgFillsTheMessageWithCaptions()
        Dim msg As New clsXMLMessage
        ' Each control name in the pipe list supplies the caption for the next placeholder in
        ' order, so Amount|CustName gives Amount first and Customer Name second; without captions
        ' the stored message is returned as is.
        Assert.Equal("Customer Name is required", msg.FnGetMsg("1001", "en-US", "CustName", "Table", Captions))
        Assert.Equal("Amount must be greater than Customer Name", msg.FnGetMsg("1002", "en-US", "Amount|CustName", "Table", Captions))
        Assert.Equal("The record was saved.", msg.FnGetMsg("1003", "en-US"))
    End Sub
End Class
