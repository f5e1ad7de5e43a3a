Imports LORDETRA.FRW.TTDeveloper

''' <summary>
''' Checks the string utilities: binary conversion and bit rotation, reversible text encoding,
''' spelling small numbers in words, moving DataSets to and from XML, and the XML name encoder. All
''' tests share one StrManip instance, so the results rely on its methods carrying nothing over
''' between calls.
''' </summary>
Public Class StrManipTests
    Private ReadOnly sm As New StrManip

    <Fact>
    Public Sub BinaryConversionAndRotation()
        Assert.Equal("1010", sm.DecToBinary(10))
        ' Run apart, so that a loop that never ends fails the test instead of hanging the run.
        Dim zero = Threading.Tasks.Task.Run(Function() sm.DecToBinary(0))
        Assert.True(zero.Wait(10000))
        Assert.Equal("0", zero.Result)
        Assert.Equal(10, sm.BinaryToDec("1010"))
        ' RShift moves the last bit to the front, turning 1011 into 1101, and LShift moves the
        ' first bit to the end, turning 1011 into 0111.
        Assert.Equal("1101", sm.RShift("1011"))
        Assert.Equal("0111", sm.LShift("1011"))
    End Sub

    <Fact>
    Public Sub EncryptThenDecryptGivesTheLowerCasedText()
        Dim plain = "Teller 42"
        Dim secret = sm.Encrypt(plain)
        ' The secret must differ from the lower-cased input, and decrypting gives that lower-cased
        ' text, so the case of the input is lost.
        Assert.NotEqual("teller 42", secret)
        Assert.Equal("teller 42", sm.Decrypt(secret))
    End Sub

    ''' <summary>
    ''' Every spelt number starts with a space, and "and" appears only between the hundreds and the
    ''' rest; 0 spells as an empty string.
    ''' </summary>
    <Theory>
    <InlineData("7", " Seven")>
    <InlineData("10", " Ten")>
    <InlineData("11", " Eleven")>
    <InlineData("42", " Forty Two")>
    <InlineData("100", " One Hundred")>
    <InlineData("111", " One Hundred and Eleven")>
    <InlineData("215", " Two Hundred and Fifteen")>
    <InlineData("0", "")>
    Public Sub SpellsNumbersOfUpToThreeDigits(ByVal number As String, ByVal words As String)
        Assert.Equal(words, sm.spell(number))
    End Sub

    Private Shared Function Codes() As DataSet
        Dim ds As New DataSet
        Dim table = ds.Tables.Add("Row")
        table.Columns.Add("Code", GetType(Integer))
        table.Columns.Add("Name", GetType(String))
        table.Rows.Add(1, "One")
        Return ds
    End Function

    <Fact>
    Public Sub DataSetsGoToXmlAndBackWithAndWithoutASchema()
        Dim ds = Codes()
        Dim xml = sm.FnDSToXML(ds)
        Assert.Contains("<Code>1</Code>", xml)
        ' Without a schema every column is inferred as String; passing the original schema
        ' restores Integer for Code.
        Dim inferred = sm.FnXMLToDS(xml)
        Assert.Equal(GetType(String), inferred.Tables("Row").Columns("Code").DataType)
        Dim typed = sm.FnXMLToDS(xml, ds.GetXmlSchema())
        Assert.Equal(GetType(Integer), typed.Tables("Row").Columns("Code").DataType)
        Assert.Equal("One", CStr(typed.Tables("Row").Rows(0)("Name")))
    End Sub

    <Fact>
    Public Sub XmlIsWrittenInAttributeOrElementForm()
        ' Line breaks and double spaces are stripped so that only the attribute-form structure is
        ' compared.
        Assert.Equal("<NewDataSet><Row Code=""1"" Name=""One"" /></NewDataSet>", sm.FnXMLInAttrFrmt(Codes()).Replace(vbCr, "").Replace(vbLf, "").Replace("  ", ""))
        Assert.Contains("<Name>One</Name>", sm.FnXMLInEltFrmt(Codes()))
        ' FnXMLToColl collects the text of each child of the root in document order.
        Assert.Equal({"1", "Two"}, sm.FnXMLToColl("<R><A>1</A><B>Two</B></R>").Cast(Of String)())
    End Sub

    <Fact>
    Public Sub EncoderEncodesAndDecodesXmlNames()
        Dim enc As New Encoder
        ' Encode applies XML name escaping, turning a space into _x0020_, and Decode reverses it.
        Assert.Equal("Account_x0020_No", enc.Encode("Account No"))
        Assert.Equal("Account No", enc.Decode("Account_x0020_No"))
    End Sub
End Class
