Imports System.Xml
Imports System.IO
Imports System.Text

Namespace TTErrorHandler
''' <summary>
''' Inherits MarshalByRefObject so callers in another AppDomain reach this instance by reference,
''' not by a copy.
''' </summary>
Public Class ErrorHandler
    Inherits MarshalByRefObject
    'Class to handle Error-If Log Error Option is TURE else LogErr option fales then it handles what ever methods neeed to be taken

    '=============================Properties-Set Values of Variables
    Private p_strUserName As String
    Private p_strAppName As String
    Private p_strAppPath As String
    Private p_strOptValue As String
    Private p_blnLogError As Boolean

    Public Property PropUserName() As String
        Get
            Return p_strUserName
        End Get
        Set(ByVal Value As String)
            p_strUserName = Value
        End Set
    End Property
    Public Property PropAppName() As String
        Get
            Return p_strAppName
        End Get
        Set(ByVal Value As String)
            p_strAppName = Value
        End Set
    End Property

    Public Property PropErrMsgOption() As udtErrMsg
        Get
            Return p_strOptValue
        End Get
        Set(ByVal Value As udtErrMsg)
            p_strOptValue = Value
        End Set
    End Property
    Public Property PropLogErrOpt() As Boolean
        Get
            Return p_blnLogError
        End Get
        Set(ByVal Value As Boolean)
            p_blnLogError = Value
        End Set
    End Property
    Public Property PropAppPath() As String
        Get
            Return p_strAppPath
        End Get
        Set(ByVal Value As String)
            p_strAppPath = Value
        End Set
    End Property

    'this code is used to handle exceptions 
    '=======================FUNC: FuncErrDesc
    'Purpose: Centralised Error Function.This function handles the error raised in various conditions
    'Parameters: DefaultMsg- If LogError is False then Default Error Message is displayed
    '                      - if LogError  is TRUE Which will call the customised method which would store the error montices
    Public Function FuncErrDesc(ByVal Excep As Exception, Optional ByVal strOption As udtErrMsg = udtErrMsg.CustomisedErrMsg)
        Dim IntPos As String

        ' A stored option ("0" or "1") overrides only the default CustomisedErrMsg argument. Any
        ' other argument is forced to DefaultErrMsg. With nothing stored, the argument is used as
        ' given.
        If p_strOptValue <> "" Then
            If strOption <> udtErrMsg.CustomisedErrMsg Then
                strOption = udtErrMsg.DefaultErrMsg
            Else
                strOption = CType(p_strOptValue, udtErrMsg)
            End If
        End If

        If strOption = udtErrMsg.DefaultErrMsg Then
            strErrMsg = Excep.Message
        ElseIf strOption = udtErrMsg.CustomisedErrMsg Then
            Dim MyManager As Resources.ResourceManager
            Dim strMsg As String
            MyManager = New Resources.ResourceManager("TTErrorHandler.ErrorMsg", GetType(ErrorHandler).Assembly)
            ' The lookup key is the VB Err.Number as text, not anything read from Excep.
            strMsg = MyManager.GetString(CStr(Err.Number))

            'It looks into the resource file for error codes and messages
            If strMsg <> "" Then
                ' Resource entries must take the form "message|type". For "Disk full|Warning",
                ' IntPos is 10, strErrMsg gets "Disk full" and strErrType gets "Warning".
                IntPos = InStr(strMsg, "|", CompareMethod.Text)
                strErrMsg = Left$(strMsg, IntPos - 1)
                strErrType = Mid$(strMsg, IntPos + 1)
            Else
                'If Error remains unknown for the resource file. 
                ' .NET itself raises custom error
                'and goes ahead with this 
                strErrMsg = Excep.Message
                strErrType = ""
            End If
        End If
    End Function
    'FUNCTION: FuncWriteErrLog
    'PARAMETERS:  ErrNum- Stores Error Number/ErNumber from err Obj.
    '                      ErrDesc-Stores Error Description/ErDSc from err Obj.
    '                      Trace-Stack Trace
    'This Sub Would be used for storing the Error Log.File would be created if not present
    Public Function FuncWriteErrLog(ByVal ErrNum As Long, ByVal ErrDesc As String, ByVal Trace As String)

        ' When logging is off, nothing is written and no file is created.
        If p_blnLogError = True Then
            ' The log is TTErrors.xml in the PropAppPath folder, joined with the OS's separator.
            If File.Exists(Path.Combine(p_strAppPath, "TTErrors.xml")) Then
                Dim doc1 As New Xml.XmlDocument()
                ' Without a resolver, DTD and external entity references in the log are not
                ' fetched on load.
                doc1.XmlResolver = Nothing
                doc1.Load(Path.Combine(p_strAppPath, "TTErrors.xml"))
                Dim nodeErrorLog As XmlNode = doc1.SelectSingleNode("ErrorLog")
                ' Names continue from the child count. With 3 entries, the new node is
                ' "ErrorMsg4".
                Dim IntCount As Integer = nodeErrorLog.ChildNodes.Count + 1

                Dim NewErrMsgName As String = "ErrorMsg" & IntCount

                'Create your new Error Node
                Dim nodeRoot As XmlNode
                Dim node As XmlElement

                nodeRoot = doc1.DocumentElement
                node = doc1.CreateElement(NewErrMsgName)
                node.InnerXml = "<ErrNumber>" & ErrNum & "</ErrNumber>" & vbCrLf & "<ErrDescription>" & Security.SecurityElement.Escape(ErrDesc) & "</ErrDescription>" & vbCrLf & "<StackTrace>" & Security.SecurityElement.Escape(Trace) & "</StackTrace>" & vbCrLf & "<UserName>" & Security.SecurityElement.Escape(p_strUserName) & "</UserName>" & vbCrLf & "<AppName> " & Security.SecurityElement.Escape(p_strAppName) & " </AppName>" & vbCrLf & "<Date>" & Now & "</Date>"

                'And add it to the end of the document
                nodeRoot.InsertAfter(node, nodeRoot.LastChild)
                doc1.Save(Path.Combine(p_strAppPath, "TTErrors.xml"))

            Else
                'this is for the first Error Record  
                XWriter = New XmlTextWriter(Path.Combine(p_strAppPath, "TTErrors.xml"), System.Text.Encoding.UTF8)
                XWriter.WriteStartDocument(False)
                XWriter.WriteStartElement("ErrorLog")
                XWriter.WriteStartElement("ErrorMsg1")
                XWriter.WriteElementString("ErrNumber", CStr(ErrNum))
                XWriter.WriteElementString("ErrDescription", ErrDesc)
                XWriter.WriteElementString("StackTrace", Trace)
                XWriter.WriteElementString("UserName", p_strUserName)
                XWriter.WriteElementString("AppName", p_strAppName)
                XWriter.WriteElementString("Date", Now)
                XWriter.WriteEndElement()
                XWriter.WriteEndElement()
                XWriter.WriteEndDocument()
                XWriter.Close()

            End If

        End If
    End Function
    '=====================================End of Function    FuncWriteErrLog
    Enum udtErrMsg
        DefaultErrMsg = 0
        CustomisedErrMsg = 1
    End Enum

    Public strErrType As String
    Public strErrMsg As String

    Private document As New XmlDataDocument
    'The variables used by ErrorHandler
    Private xmln As XmlNodeList
    Private FilAcc As FileAccess
    Private XWriter As XmlWriter
    Private EvntLog As System.Diagnostics.EventLog
    Private sSource As String
    Private sLog As String
    Private sEvent As String
    Private sMachine As String

End Class

End Namespace
