Imports LORDETRA.FRW.TTDenomination

''' <summary>
''' Each save and read gives an array whose element 0 is "-1" when rows were saved or found and "0"
''' when there were none. For reads, element 1 is the grid XML.
''' </summary>
Public Class DenominationTests
    ''' <summary>
    ''' Read-back grids are compared as exact strings, so the stored XML must come back with the
    ''' same attribute order and single quotes.
    ''' </summary>
    Private Const OneRow As String = "<CASHGRID><AccDenomD Denom_Fk='1' RecdCnt='2' IssdCnt='0' RecdAmt='200.00' IssdAmt='0.00' TotValue='200.00' CyID='INR' /></CASHGRID>"
    ' The first row has no issued values, as DataSet.GetXml leaves out null cells.
    Private Const TwoRows As String = "<CASHGRID><AccDenomD Denom_Fk='1' RecdCnt='1' RecdAmt='100.00' TotValue='100.00' CyID='INR' />" &
                                      "<AccDenomD Denom_Fk='2' RecdCnt='0' IssdCnt='3' RecdAmt='0.00' IssdAmt='150.00' TotValue='-150.00' CyID='INR' /></CASHGRID>"
    ' Read back, the left-out values are NULL and come back empty; the second row keeps its own.
    Private Const TwoRowsRead As String = "<CASHGRID><AccDenomD Denom_Fk='1' RecdCnt='1' IssdCnt='' RecdAmt='100.00' IssdAmt='' TotValue='100.00' CyID='INR' />" &
                                          "<AccDenomD Denom_Fk='2' RecdCnt='0' IssdCnt='3' RecdAmt='0.00' IssdAmt='150.00' TotValue='-150.00' CyID='INR' /></CASHGRID>"

    <Fact>
    Public Sub ATransactionsGridIsSavedReplacedAndReadBack()
        Dim denom As New clsDenomination
        Dim purp = NewKey("P")
        Assert.Equal("-1", denom.FnInsDenomDet("u1", OneRow, "42", purp, "maker", "2026-12-01 10:00:00", "BR1", "2026-12-01")(0))
        Dim got = denom.FnGetDenomXml("u1", purp, "42", "BR1", "2026-12-01")
        Assert.Equal("-1", got(0))
        Assert.Equal(OneRow, got(1))
        ' A row without Denom_Fk makes the save throw. The next read shows the grid saved before
        ' is still whole.
        Assert.ThrowsAny(Of Exception)(Function() denom.FnInsDenomDet("u1", OneRow.Replace("Denom_Fk='1' ", ""), "42", purp, "maker", "2026-12-01 10:30:00", "BR1", "2026-12-01"))
        Assert.Equal(OneRow, denom.FnGetDenomXml("u1", purp, "42", "BR1", "2026-12-01")(1))
        ' A second save for the same purpose and transaction "42" replaces the earlier rows, so
        ' only these two rows are read back.
        denom.FnInsDenomDet("u1", TwoRows, "42", purp, "maker", "2026-12-01 11:00:00", "BR1", "2026-12-01")
        ' Compared with TwoRows, the first row now carries IssdCnt='' and IssdAmt='', because the
        ' values it left out were stored as NULL.
        Assert.Equal(TwoRowsRead, denom.FnGetDenomXml("u1", purp, "42", "BR1", "2026-12-01")(1))
        ' An empty grid saves nothing and gives "0". Reading transaction "43" then gives "0" and
        ' an empty string.
        Assert.Equal("0", denom.FnInsDenomDet("u1", "", "43", purp, "maker", "2026-12-01 11:00:00", "BR1", "2026-12-01")(0))
        Dim none = denom.FnGetDenomXml("u1", purp, "43", "BR1", "2026-12-01")
        Assert.Equal("0", none(0))
        Assert.Equal("", none(1))
    End Sub

    <Fact>
    Public Sub AVaultsGridIsSavedWithoutReplacingEarlierRows()
        Dim denom As New clsDenomination
        Dim purp = NewKey("V")
        Assert.Equal("-1", denom.FnInsVaultDenomDet("u1", TwoRows, "7", purp, "maker", "2026-12-01 10:00:00", "BR1", "2026-12-01")(0))
        Assert.Equal(TwoRowsRead, denom.FnGetVaultDenomXml("u1", purp, "7", "BR1", "2026-12-01")(1))
        denom.FnInsVaultDenomDet("u1", OneRow, "7", purp, "maker", "2026-12-01 11:00:00", "BR1", "2026-12-01")
        ' A vault save appends to earlier rows. The expected XML is TwoRowsRead without its
        ' closing tag followed by OneRow without its opening tag, which gives three rows in one
        ' CASHGRID.
        Assert.Equal(TwoRowsRead.Replace("</CASHGRID>", "") & OneRow.Replace("<CASHGRID>", ""), denom.FnGetVaultDenomXml("u1", purp, "7", "BR1", "2026-12-01")(1))
        ' The status reflects what this call saved: an empty grid gives "0" even though vault "7"
        ' already holds rows.
        Assert.Equal("0", denom.FnInsVaultDenomDet("u1", "", "7", purp, "maker", "2026-12-01 12:00:00", "BR1", "2026-12-01")(0))
    End Sub

    <Fact>
    Public Sub DenominationValuesAndCurrencyIdsComeFromTheMasters()
        Dim denom As New clsDenomination
        Dim cy = NewKey("C").Substring(0, 10)
        Scalar("INSERT INTO CSH_Currency (CyID, CyName) VALUES (@p0, 'Test')", cy)
        ' Two denominations are added for the new currency, and @p0 is reused for both rows.
        Scalar("INSERT INTO CSH_DenomMaster (CurrID_FK, DenomValue, DenomName) VALUES (@p0, 500, 'Five hundred'), (@p0, 10, 'Ten')", cy)
        Dim coln As New Collection
        coln.Add(cy)
        Dim values = denom.FnGetDenomValues("u1", coln)
        Assert.Equal("-1", values(0))
        Assert.Contains("<DenomName>Five hundred</DenomName>", values(1))
        Dim unknown As New Collection
        unknown.Add("NONE")
        ' A currency id that has no denominations gives "0".
        Assert.Equal("0", denom.FnGetDenomValues("u1", unknown)(0))
        Dim ids = denom.FnGetCyID("u1")
        Assert.Equal("-1", ids(0))
        ' FnGetCyID gives the currency ids as one comma-separated string in element 1, so it is
        ' split before the check.
        Assert.Contains(cy, ids(1).Split(","c))
    End Sub
End Class
