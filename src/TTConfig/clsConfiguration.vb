Imports System.IO
Imports System.Xml

Namespace TTConfig

    ''' <summary>
    ''' Reads one setting from LORDETRAFRW.config, the settings file beside the built library.
    ''' An unknown key gives "".
    ''' </summary>
    Public Class clsConfiguration

        Public Function FnGetConfigDet(ByVal strKey As String) As String
            Dim doc As New XmlDocument
            Dim node As XmlNode
            doc.XmlResolver = Nothing
            doc.Load(Path.Combine(Path.GetDirectoryName(GetType(clsConfiguration).Assembly.Location), "LORDETRAFRW.config"))
            node = doc.SelectSingleNode("/configuration/appSettings/add[@key='" & strKey & "']")
            If node Is Nothing Then Return ""
            Return node.Attributes("value").Value
        End Function

    End Class

End Namespace
