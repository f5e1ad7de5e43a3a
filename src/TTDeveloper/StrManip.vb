Option Strict Off
Option Explicit On
Imports System.IO
Imports System.Threading
Imports System.Globalization
Imports System.Runtime.InteropServices.Marshal
Imports System.Math
Imports System.Text
Imports System.Xml
Imports LORDETRA.FRW.TTErrorHandler

Namespace TTDeveloper
    ''' <summary>
    ''' Groups string helpers: a binary rotation cipher, number spelling, DataSet/XML conversion and
    ''' culture-checked resource lookup. Several methods keep working values in the fields below, so
    ''' one instance carries state between calls.
    ''' </summary>
    <System.Runtime.InteropServices.ProgId("TortaLor_NET.StrManip")> Public Class StrManip
        Dim objErr As New LORDETRA.FRW.TTErrorHandler.ErrorHandler ' For Error Handling
        ''' <summary>
        ''' Working fields for FnXMLToColl; inti is also the loop counter in FnXMLInAttrFrmt and
        ''' FnXMLInEltFrmt, so overlapping calls on one instance overwrite each other's values.
        ''' </summary>
        Dim elemList As XmlNodeList
        Dim xmlDoc As XmlDocument
        Dim root As XmlElement
        Dim coll As Collection
        Dim inti As Integer
        Dim dsData As DataSet
        Dim objconfig As New LORDETRA.FRW.TTConfig.clsConfiguration
        ''' <summary>
        ''' These fields are set by each FNReadResource call and kept afterwards; Objci ends as the
        ''' culture actually used for the lookup.
        ''' </summary>
        Dim objRM As Resources.ResourceManager
        Dim Objci As System.Globalization.CultureInfo
        Dim strAllowedCulture As String
        Dim strDefaultCulture As String

        Dim strArr
        Dim intCount As Integer
        Dim BlnAllowedCul As Boolean = False
        ''' <summary>
        ''' Collects binary digits least significant first by repeated halving, then reverses them,
        ''' e.g. 6 gives "0", "1", then the final "1", so "011" reversed is "110". Because innumber
        ''' is ByRef, a caller's value above 1 ends as 1.
        ''' </summary>
        Public Function DecToBinary(ByRef innumber As Integer) As String
            Dim strbinary As String
            Try
                Do Until innumber <= 1
                    ' Str puts a leading space before non-negative numbers, so Trim keeps the
                    ' digit string free of blanks.
                    strbinary = Trim(strbinary) + Trim(Str(innumber Mod 2))
                    ' Int truncates the Double produced by /, so odd values halve downwards, e.g.
                    ' 5 becomes 2.
                    innumber = Int(innumber / 2)
                Loop
                strbinary = Trim(strbinary) + Trim(Str(innumber))
                strbinary = StrReverse(strbinary)
                DecToBinary = strbinary
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Stores the digits right to left in chartemp(1..n), index 0 unused, then adds each digit
        ''' times 2^(position-1): "110" reverses to "011", giving 0*1 + 1*2 + 1*4 = 6. An empty
        ''' string returns 0.
        ''' </summary>
        Public Function BinaryToDec(ByRef innumber As String) As Integer
            Dim chartemp() As String
            Dim intcounter As Int16
            Try
                ReDim chartemp(Len(innumber))
                For intcounter = 1 To Len(innumber)
                    chartemp(intcounter) = Mid(StrReverse(innumber), intcounter, 1)
                Next
                For intcounter = 1 To Len(innumber)
                    BinaryToDec = BinaryToDec + (Val(chartemp(intcounter)) * (Math.Pow(2, (intcounter - 1))))
                Next
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Rotates right by one: the last character moves to the front, e.g. "1000011" becomes
        ''' "1100001". An empty string gives Mid a length of -1, which throws.
        ''' </summary>
        Public Function RShift(ByRef instring1 As String) As String
            Try
                RShift = Mid(instring1, Len(instring1), 1) + Mid(instring1, 1, Len(instring1) - 1)
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Rotates left by one, the inverse of RShift: the first character moves to the end, e.g.
        ''' "1100001" becomes "1000011". An empty string throws as in RShift.
        ''' </summary>
        Public Function LShift(ByRef instring1 As String) As String
            Try
                LShift = Mid(instring1, 2, Len(instring1) - 1) + Mid(instring1, 1, 1)
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Lower-cases each character, writes its code as 7-bit binary, rotates it left and maps it
        ''' back: "a" is 97 = 1100001, rotated to 1000011 = 67, so "A" and "a" both give "C". An
        ''' empty input returns Nothing.
        ''' </summary>
        Public Function Encrypt(ByRef instring2 As String) As String
            Dim inti As Int16
            Dim intbinnumber As Integer
            Dim strtemp As String
            Dim intnumber As Integer
            Dim strbinarynum As String
            Try
                For inti = 1 To Len(instring2)
                    intnumber = Asc(LCase(Mid(instring2, inti, 1)))
                    ' DecToBinary changes intnumber through ByRef; that does not matter here
                    ' because intnumber is reassigned below before use.
                    strbinarynum = DecToBinary(intnumber)
                    ' Padding to 7 bits makes leading zeros take part in the rotation; codes of
                    ' 128 and above already have more digits and rotate over their own length.
                    If Len(strbinarynum) < 7 Then
                        For intbinnumber = 1 To 7 - Len(strbinarynum)
                            strbinarynum = "0" + strbinarynum
                        Next
                    End If
                    strbinarynum = LShift(strbinarynum)
                    intnumber = BinaryToDec(strbinarynum)
                    strtemp = Chr(intnumber)
                    Encrypt = Encrypt + strtemp
                Next
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Mirror of Encrypt: pads each code to 7 bits and rotates right, undoing LShift, e.g. "C"
        ''' is 67 = 1000011, rotated to 1100001 = 97, "a". Case is not restored.
        ''' </summary>
        Public Function Decrypt(ByRef instring2 As String) As String
            Dim inti As Int16
            Dim intbinnumber As Object
            Dim strtemp As String
            Dim intnumber As Integer
            Dim strbinarynum As String
            Try
                For inti = 1 To Len(instring2)
                    intnumber = Asc(Mid(instring2, inti, 1))
                    strbinarynum = DecToBinary(intnumber)
                    ' Re-padding restores zeros lost when the encrypted code was small, e.g. 2
                    ' comes back as "10", pads to 0000010 and rotates to 0000001 = 1.
                    If Len(strbinarynum) < 7 Then
                        For intbinnumber = 1 To 7 - Len(strbinarynum)
                            strbinarynum = "0" + strbinarynum
                        Next
                    End If
                    strbinarynum = RShift(strbinarynum)
                    intnumber = BinaryToDec(strbinarynum)
                    strtemp = Chr(intnumber)
                    Decrypt = Decrypt + strtemp
                Next
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Spells a one- to three-digit string in words, each with a leading space, e.g. "342"
        ''' gives " Three Hundred and Forty Two" and "115" gives " One Hundred and Fifteen". A
        ''' non-zero string of four or more characters writes past temp(3) and raises
        ''' IndexOutOfRangeException.
        ''' </summary>
        Public Function spell(ByRef strnum As String) As String
            Dim thishundred As Boolean
            Dim thistwodigits As Boolean
            Dim instring As String
            Dim temp(3) As String
            Dim intcounter As Short
            Dim strstr As String
            Try
                ' Val of "0", "000", an empty string or non-numeric text is 0, so all of these
                ' return an empty string.
                If Val(strnum) = 0 Then spell = "" : Exit Function
                For intcounter = 1 To Len(strnum)
                    If Val(Mid(strnum, 1, 1)) <> 0 And Val(Mid(strnum, 2, 2)) <> 0 And Len(strnum) = 3 And intcounter = 1 Then
                        thishundred = True
                    ElseIf Len(strnum) = 3 And intcounter = 1 And Val(Mid(strnum, intcounter, 1)) <> 0 Then
                        thistwodigits = True
                    Else
                        thishundred = False
                        thistwodigits = False
                    End If
                    temp(intcounter) = Mid(strnum, intcounter, 1)
                    Select Case temp(intcounter)
                        Case "1"
                            ' A 1 speaks as " One" only in the units or hundreds place; in the
                            ' tens place it adds nothing and the next digit supplies the teen
                            ' word.
                            If (intcounter = 1 Or intcounter = 3) And Len(strnum) = 3 Then strstr = " One"
                            If intcounter = 2 And Len(strnum) = 2 Then strstr = " One"
                            If Len(strnum) = 1 Then strstr = " One"
                            If ((intcounter = 3 And Len(strnum) = 3) Or (intcounter = 2 And Len(strnum) = 2)) And temp(intcounter - 1) = "1" Then strstr = " Eleven"
                        Case "2"
                            strstr = " Two"
                            If (intcounter = 2 And Len(strnum) = 3) Or (intcounter = 1 And Len(strnum) = 2) Then strstr = " Twenty"
                            If ((intcounter = 3 And Len(strnum) = 3) Or (intcounter = 2 And Len(strnum) = 2)) And temp(intcounter - 1) = "1" Then strstr = " Twelve"
                        Case "3"
                            strstr = " Three"
                            If (intcounter = 2 And Len(strnum) = 3) Or (intcounter = 1 And Len(strnum) = 2) Then strstr = " Thirty"
                            If ((intcounter = 3 And Len(strnum) = 3) Or (intcounter = 2 And Len(strnum) = 2)) And temp(intcounter - 1) = "1" Then strstr = " Thirteen"
                        Case "4"
                            strstr = " Four"
                            If (intcounter = 2 And Len(strnum) = 3) Or (intcounter = 1 And Len(strnum) = 2) Then strstr = " Forty"
                            If ((intcounter = 3 And Len(strnum) = 3) Or (intcounter = 2 And Len(strnum) = 2)) And temp(intcounter - 1) = "1" Then strstr = " Fourteen"
                        Case "5"
                            strstr = " Five"
                            If (intcounter = 2 And Len(strnum) = 3) Or (intcounter = 1 And Len(strnum) = 2) Then strstr = " Fifty"
                            If ((intcounter = 3 And Len(strnum) = 3) Or (intcounter = 2 And Len(strnum) = 2)) And temp(intcounter - 1) = "1" Then strstr = " Fifteen"
                        Case "6"
                            strstr = " Six"
                            If (intcounter = 2 And Len(strnum) = 3) Or (intcounter = 1 And Len(strnum) = 2) Then strstr = " Sixty"
                            If ((intcounter = 3 And Len(strnum) = 3) Or (intcounter = 2 And Len(strnum) = 2)) And temp(intcounter - 1) = "1" Then strstr = " Sixteen"
                        Case "7"
                            strstr = " Seven"
                            If (intcounter = 2 And Len(strnum) = 3) Or (intcounter = 1 And Len(strnum) = 2) Then strstr = " Seventy"
                            If ((intcounter = 3 And Len(strnum) = 3) Or (intcounter = 2 And Len(strnum) = 2)) And temp(intcounter - 1) = "1" Then strstr = " Seventeen"
                        Case "8"
                            strstr = " Eight"
                            If (intcounter = 2 And Len(strnum) = 3) Or (intcounter = 1 And Len(strnum) = 2) Then strstr = " Eighty"
                            If ((intcounter = 3 And Len(strnum) = 3) Or (intcounter = 2 And Len(strnum) = 2)) And temp(intcounter - 1) = "1" Then strstr = " Eighteen"
                        Case "9"
                            strstr = " Nine"
                            If (intcounter = 2 And Len(strnum) = 3) Or (intcounter = 1 And Len(strnum) = 2) Then strstr = " Ninety"
                            If ((intcounter = 3 And Len(strnum) = 3) Or (intcounter = 2 And Len(strnum) = 2)) And temp(intcounter - 1) = "1" Then strstr = " Nineteen"
                        Case "0"
                            ' A 0 adds nothing unless it follows a tens digit of 1, as in "10" or
                            ' "110", where it gives " Ten".
                            If intcounter = 3 And temp(intcounter - 1) = "1" And (Len(strnum) = 3) Then strstr = " Ten"
                            If intcounter = 2 And temp(intcounter - 1) = "1" And (Len(strnum) = 2) Then strstr = " Ten"
                    End Select
                    ' The hundreds word goes on the first of three digits: " Hundred and" when the
                    ' last two digits are non-zero, as in "342", and " Hundred" alone when they
                    ' are zero, as in "300".
                    If thishundred Then
                        strstr = strstr + " Hundred and"
                    ElseIf thistwodigits Then
                        strstr = strstr + " Hundred"
                    End If
                    instring = instring + strstr
                    strstr = ""
                Next
                spell = instring
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Appends the Indian place-value word for a digit group: segment 2 gives Thousand, 3 Lakh
        ''' and 4 Crore; any other segment returns Nothing.
        ''' </summary>
        Private Function DigitStatus(ByRef strdigit As String, ByRef segmentnum As Short) As String
            Try
                Select Case segmentnum
                    Case 2
                        DigitStatus = strdigit + " Thousand"
                    Case 3
                        DigitStatus = strdigit + " Lakh"
                    Case 4
                        DigitStatus = strdigit + " Crore"
                End Select
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Serialises the DataSet's data through a StringWriter into a string; WriteXml with no
        ''' mode writes no inline schema.
        ''' </summary>
        Public Function FnDSToXML(ByVal DS As System.Data.DataSet) As String
            Dim sb As System.Text.StringBuilder
            Dim sw As StringWriter
            Dim strXML As String
            Try
                sb = New System.Text.StringBuilder
                sw = New StringWriter(sb)
                DS.WriteXml(sw)
                strXML = sw.ToString
                FnDSToXML = strXML
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' When a schema string is given it is loaded first, so ReadXml fills its tables and column
        ''' types instead of inferring them; a blank schema is skipped.
        ''' </summary>
        Public Function FnXMLToDS(ByVal sXML As String, Optional ByVal strxmlsch As String = "") As DataSet
            Dim sr As StringReader
            Dim srsch As StringReader
            Dim ds As DataSet
            Dim xrs As XmlReaderSettings
            Try
                ds = New DataSet
                If strxmlsch.Trim <> "" Then
                    srsch = New StringReader(strxmlsch)
                    ds.ReadXmlSchema(srsch)
                End If
                sr = New StringReader(sXML)
                xrs = New XmlReaderSettings
                ' With DTDs prohibited and no resolver, a document containing a DOCTYPE raises
                ' XmlException and nothing external is fetched while reading.
                xrs.DtdProcessing = DtdProcessing.Prohibit
                xrs.XmlResolver = Nothing
                ds.ReadXml(XmlReader.Create(sr, xrs))
                FnXMLToDS = ds
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Sets every column of every table to attribute mapping, then returns GetXml, e.g.
        ''' &lt;Table&gt;&lt;Id&gt;1&lt;/Id&gt;&lt;/Table&gt; becomes &lt;Table Id="1" /&gt;. The
        ''' caller's DataSet keeps the changed mapping.
        ''' </summary>
        Public Function FnXMLInAttrFrmt(ByVal ds As DataSet) As String
            Dim dc As DataColumn
            For inti = 0 To ds.Tables.Count - 1
                For Each dc In ds.Tables(inti).Columns
                    dc.ColumnMapping = MappingType.Attribute
                Next
            Next
            FnXMLInAttrFrmt = ds.GetXml()
        End Function
        ''' <summary>
        ''' Counterpart of FnXMLInAttrFrmt: maps every column to a child element and returns GetXml,
        ''' also leaving the caller's DataSet changed.
        ''' </summary>
        Public Function FnXMLInEltFrmt(ByVal ds As DataSet) As String
            Dim dc As DataColumn
            For inti = 0 To ds.Tables.Count - 1
                For Each dc In ds.Tables(inti).Columns
                    dc.ColumnMapping = MappingType.Element
                Next
            Next
            FnXMLInEltFrmt = ds.GetXml()
        End Function

        ''' <summary>
        ''' Returns a 1-based Collection of the InnerText of each direct child node of the root, in
        ''' order, e.g. &lt;r&gt;&lt;a&gt;x&lt;/a&gt;&lt;b&gt;y&lt;/b&gt;&lt;/r&gt; gives "x", "y".
        ''' Text and comment children count as items too.
        ''' </summary>
        Public Function FnXMLToColl(ByVal strXml As String) As Collection
            Try
                xmlDoc = New XmlDocument()
                xmlDoc.XmlResolver = Nothing
                coll = New Collection
                xmlDoc.LoadXml(strXml)
                root = xmlDoc.DocumentElement
                elemList = root.ChildNodes
                For inti = 0 To elemList.Count - 1
                    coll.Add(elemList.Item(inti).InnerText)
                Next
                FnXMLToColl = coll
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Looks up strCode in the resource set chosen by strPurpose, using Strlang's culture if
        ''' the configuration allows it and DefaultCulture otherwise. The thread cultures are
        ''' switched only for the lookup.
        ''' </summary>
        Public Function FNReadResource(ByVal strCode As String, ByVal Strlang As String, Optional ByVal strPurpose As String = "MSG") As String
            Dim tempCultureInfo As System.Globalization.CultureInfo = Thread.CurrentThread.CurrentCulture
            Dim tempCultureInfoUi As System.Globalization.CultureInfo = Thread.CurrentThread.CurrentUICulture
            Try
                Dim strresname As String
                ' CreateSpecificCulture turns a neutral name into a specific one, e.g. "fr"
                ' becomes "fr-FR", so the allowed list needs specific names to match; an unknown
                ' name throws.
                Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.CreateSpecificCulture(Strlang)
                Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(Strlang)
                Objci = System.Threading.Thread.CurrentThread.CurrentCulture

                strAllowedCulture = objconfig.FnGetConfigDet("AllowedCulture")
                strDefaultCulture = objconfig.FnGetConfigDet("DefaultCulture")
                ' AllowedCulture is a "|"-separated list compared case-insensitively against the
                ' culture name, e.g. "en-US|fr-FR".
                strArr = Split(strAllowedCulture, "|")
                BlnAllowedCul = False
                For intCount = 0 To strArr.length - 1
                    If UCase(Objci.Name) = UCase(strArr(intCount)) Then
                        BlnAllowedCul = True
                        Exit For
                    End If
                Next
                If Not BlnAllowedCul Then
                    Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.CreateSpecificCulture(strDefaultCulture)
                    Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(strDefaultCulture)
                    Objci = System.Threading.Thread.CurrentThread.CurrentCulture
                End If

                ' Only "CAPTION" and "MSG" pick a resource set; any other purpose leaves
                ' strresname Nothing, the ResourceManager constructor throws and the inner Catch
                ' returns Nothing.
                If strPurpose = "CAPTION" Then
                    strresname = "TORTALORCBSCAPTIONRES"
                ElseIf strPurpose = "MSG" Then
                    strresname = "LORDETRARES"
                End If
                Try
                    objRM = New Resources.ResourceManager(strresname, System.Reflection.Assembly.GetExecutingAssembly())
                    ' GetString returns Nothing for a missing key, and a missing resource set
                    ' raises an exception caught below, so callers get Nothing in both cases.
                    FNReadResource = objRM.GetString(strCode, Objci)
                Catch ex As Exception
                    FNReadResource = Nothing
                End Try
            Catch
                Throw
            Finally
                ' Restore the previous thread cultures so that later formatting does not keep the changed culture
                Thread.CurrentThread.CurrentCulture = tempCultureInfo
                Thread.CurrentThread.CurrentUICulture = tempCultureInfoUi
            End Try

        End Function
    End Class

End Namespace
