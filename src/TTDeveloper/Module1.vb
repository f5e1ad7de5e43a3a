Imports System.Xml.Serialization
Imports System.Xml
Namespace TTDeveloper
    Module Module1
        ''' <summary>
        ''' Holds the local time at which Main ran, and the default Date value until Main runs.
        ''' </summary>
        Public gdatServerStarted As Date
        Public Sub Main()
            gdatServerStarted = Now()
            Debug.WriteLine("Executing Sub Main")
        End Sub

    End Module

    ''' <summary>
    ''' XmlConvert escapes characters not allowed in XML names, e.g. a space becomes _x0020_; Decode
    ''' reverses it.
    ''' </summary>
    Public Class Encoder

        Public Function Encode(ByVal StrXML As String) As String
            Encode = XmlConvert.EncodeName(StrXML)
        End Function
        Public Function Decode(ByVal StrXML As String) As String
            Decode = XmlConvert.DecodeName(StrXML)
        End Function
    End Class
End Namespace
