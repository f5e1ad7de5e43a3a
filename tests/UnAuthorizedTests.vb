Imports Maker = LORDETRA.FRW.TTUnAuthorized.TTUnAuthorized

''' <summary>
''' Drives the maker-checker store for unauthorised records and transactions through its approval
''' flow. A screen's row in SAM_ApprvLvl sets how many distinct approvers are needed. Calls return a
''' string array whose element 0 is a status and whose element 1 is XML or a level. In the approval
''' tests "3" marks the maker approving their own entry, "4" a partial approval, "5" a repeat by the
''' same checker, "1" the final approval and "2" an approval with nothing pending.
''' </summary>
Public Class UnAuthorizedTests

    <Fact>
    Public Sub ARecordIsApprovedThroughTwoLevelsAndLeaves()
        Dim mc As New Maker
        Dim scr = NewKey("S")
        ' Two levels means two different checkers must approve before the record leaves the store.
        Scalar("INSERT INTO SAM_ApprvLvl (ScrID, ApprvLvls) VALUES (@p0, 2)", scr)
        Assert.Equal("-1", mc.FnInsertUnAuth("u1", scr, "M1", "BR1", "Code", "maker", "2026-12-01 10:00:00", "<R/>")(0))
        Dim fetched = mc.FnFetchFrmUnAuth("u1", scr, "M1", "BR1")
        Assert.Equal("-1", fetched(0))
        ' The primary key is read from the fetched XML because the insert does not return it.
        Dim pk = Fetch(fetched(1), "PkID")
        Assert.Equal("-1", mc.FnGETUnAuth("u1", pk)(0))
        ' Element 1 is the level now awaiting approval, which is 1 before any checker has
        ' approved.
        Assert.Equal("1", mc.Fn_SAM_sSelPenApprvLvlEnt("u1", scr, "M1", "BR1")(1))
        Assert.Equal("3", mc.FnApprove("u1", scr, "M1", "BR1", "maker", "2026-12-01")(0))
        Dim first = mc.FnApprove("u1", scr, "M1", "BR1", "checker1", "2026-12-01")
        Assert.Equal("4", first(0))
        Assert.Equal("checker1", Fetch(first(1), "LstApprvdBy"))
        Assert.Equal("5", mc.FnApprove("u1", scr, "M1", "BR1", "checker1", "2026-12-01")(0))
        ' The repeat by checker1 did not count, so only now is level 2 pending.
        Assert.Equal("2", mc.Fn_SAM_sSelPenApprvLvlEnt("u1", scr, "M1", "BR1")(1))
        Dim last = mc.FnApprove("u1", scr, "M1", "BR1", "checker2", "2026-12-01")
        Assert.Equal("1", last(0))
        ' ApprvCnt of 2 confirms that both levels were recorded by the final approval.
        Assert.Equal("2", Fetch(last(1), "ApprvCnt"))
        Assert.Equal("2", mc.FnApprove("u1", scr, "M1", "BR1", "checker3", "2026-12-01")(0))
        ' After the final approval the record is found by none of the three reads: by key, by
        ' screen and main value, or by pending level.
        Assert.Equal("Nothing", mc.FnGETUnAuth("u1", pk)(1))
        Assert.Equal("0", mc.FnFetchFrmUnAuth("u1", scr, "M1", "BR1")(0))
        Assert.Equal("0", mc.Fn_SAM_sSelPenApprvLvlEnt("u1", scr, "M1", "BR1")(0))
    End Sub

    <Fact>
    Public Sub RecordsAreUpdatedRejectedAndDeleted()
        Dim mc As New Maker
        Dim scr = NewKey("S")
        mc.FnInsertUnAuth("u1", scr, "M1", "BR1", "Code", "maker", "2026-12-01 10:00:00", "<R/>")
        Assert.Equal("-1", mc.FnUpdateUnAuth("u1", scr, "M1", "BR1", "Name", "<R>2</R>", "editor", "2026-12-02")(0))
        ' The update records its user in LstModBy.
        Assert.Equal("editor", Fetch(mc.FnFetchFrmUnAuth("u1", scr, "M1", "BR1")(1), "LstModBy"))
        ' After the reject the record is no longer found, so a second reject and a later update
        ' both report "0".
        Assert.Equal("-1", mc.FnReject("u1", scr, "M1", "BR1")(0))
        Assert.Equal("0", mc.FnReject("u1", scr, "M1", "BR1")(0))
        Assert.Equal("0", mc.FnUpdateUnAuth("u1", scr, "M1", "BR1", "Name", "<R/>", "editor", "2026-12-02")(0))
        mc.FnInsertUnAuth("u1", scr, "M1", "BR1", "Code", "maker", "2026-12-01 10:00:00", "<R/>")
        ' Delete behaves the same way: the first call succeeds and the second finds nothing.
        Assert.Equal("-1", mc.FnDeleteUnAuth("u1", scr, "M1", "BR1")(0))
        Assert.Equal("0", mc.FnDeleteUnAuth("u1", scr, "M1", "BR1")(0))
        mc.FnInsertUnAuth("u1", scr, "M2", "BR1", "Code", "maker", "2026-12-01 10:00:00", "<R/>")
        mc.FnInsertUnAuth("u1", scr, "M2", "BR2", "Code", "maker", "2026-12-01 10:00:00", "<R/>")
        ' FnDelUnAuthRecs takes no branch and removes the main value's records in both branches in
        ' one call; a second call finds nothing.
        Assert.Equal("-1", mc.FnDelUnAuthRecs("u1", scr, "M2", "en-US")(0))
        Assert.Equal("0", mc.FnDelUnAuthRecs("u1", scr, "M2", "en-US")(0))
    End Sub

    <Fact>
    Public Sub AScreenNeedsApprovalUnlessItsLevelIsZero()
        Dim mc As New Maker
        Dim scr = NewKey("S")
        ' With no SAM_ApprvLvl row the screen needs approval ("-1"), while a row with level 0
        ' turns approval off ("0").
        Assert.Equal("-1", mc.FnChkApprv("u1", scr)(0))
        Scalar("INSERT INTO SAM_ApprvLvl (ScrID, ApprvLvls) VALUES (@p0, 0)", scr)
        Assert.Equal("0", mc.FnChkApprv("u1", scr)(0))
    End Sub

    ''' <summary>
    ''' Builds the one-row DataSet XML that the transaction calls take; OprtnID may hold several ids
    ''' joined by pipes, and CrtdBy is the acting user.
    ''' </summary>
    Private Shared Function TxnRow(ByVal scr As String, ByVal ops As String, ByVal user As String) As String
        Return "<NewDataSet><Table><ScrID>" & scr & "</ScrID><OprtnID>" & ops & "</OprtnID><SetlmntID>S1</SetlmntID><BrID>BR1</BrID>" &
               "<UIMapID>U1</UIMapID><InsgrpID>G1</InsgrpID><BusnDT>2026-12-01</BusnDT><TxnSrc>TELLER</TxnSrc>" &
               "<CrtdBy>" & user & "</CrtdBy><CrtdDt>2026-12-01 10:00:00</CrtdDt></Table></NewDataSet>"
    End Function

    <Fact>
    Public Sub TransactionsAreInsertedCheckedAndApprovedThroughTwoLevels()
        Dim mc As New Maker
        Dim scr = NewKey("S")
        Scalar("INSERT INTO SAM_ApprvLvl (ScrID, ApprvLvls) VALUES (@p0, 2)", scr)
        ' One call with A1|A2 inserts a row per operation id, which the count of 2 confirms.
        Assert.Equal("-1", mc.FnInsertUnauthTxn("u1", TxnRow(scr, "A1|A2", "maker"))(0))
        Assert.Equal(2L, CLng(Scalar("SELECT COUNT(*) FROM SAM_UnAuthTxn WHERE ScrID = @p0", scr)))
        ' MIN(PkID) picks the first inserted row, which the next assertions show is A1.
        Dim pk = CStr(Scalar("SELECT MIN(PkID) FROM SAM_UnAuthTxn WHERE ScrID = @p0", scr))
        Dim got = mc.FnGETUnAuthTXN("u1", pk)
        Assert.Equal("-1", got(0))
        Assert.Equal("A1", Fetch(got(1), "OprtnID"))
        ' A single id is enough for the approval check.
        Assert.Equal("-1", mc.FnChkApprvTXN("u1", TxnRow(scr, "A2", "maker"))(0))
        Assert.Equal("1", mc.Fn_SAM_sSelPenApprvLvl("u1", TxnRow(scr, "A1|A2", "maker"))(1))
        ' The transaction flow repeats the status codes of the record flow.
        Assert.Equal("3", mc.FnApproveTXN("u1", TxnRow(scr, "A1|A2", "maker"))(0))
        Assert.Equal("4", mc.FnApproveTXN("u1", TxnRow(scr, "A1|A2", "checker1"))(0))
        Assert.Equal("5", mc.FnApproveTXN("u1", TxnRow(scr, "A1|A2", "checker1"))(0))
        Assert.Equal("2", mc.Fn_SAM_sSelPenApprvLvl("u1", TxnRow(scr, "A1|A2", "maker"))(1))
        ' The final approval returns the XML of the approved rows, including A2.
        Dim approved = mc.FnApproveTXN("u1", TxnRow(scr, "A1|A2", "checker2"))
        Assert.Equal("1", approved(0))
        Assert.Contains("<OprtnID>A2</OprtnID>", approved(1))
        Assert.Equal("2", mc.FnApproveTXN("u1", TxnRow(scr, "A1|A2", "checker2"))(0))
        ' Once approved, the rows are found by neither the approval check, the pending-level read
        ' nor the read by key.
        Assert.Equal("0", mc.FnChkApprvTXN("u1", TxnRow(scr, "A2", "maker"))(0))
        Assert.Equal("0", mc.Fn_SAM_sSelPenApprvLvl("u1", TxnRow(scr, "A1", "maker"))(0))
        Assert.Equal("Nothing", mc.FnGETUnAuthTXN("u1", pk)(1))
    End Sub

    <Fact>
    Public Sub TransactionsAreRejectedAndDeleted()
        Dim mc As New Maker
        Dim scr = NewKey("S")
        mc.FnInsertUnauthTxn("u1", TxnRow(scr, "B1|B2|B3", "maker"))
        ' Reject acts on B1 alone and delete on B2 and B3 together; each second call reports "0"
        ' because nothing matches.
        Assert.Equal("-1", mc.FnRejectTXN("u1", TxnRow(scr, "B1", "maker"))(0))
        Assert.Equal("0", mc.FnRejectTXN("u1", TxnRow(scr, "B1", "maker"))(0))
        Assert.Equal("-1", mc.FnDeleteUnAuthTXN("u1", TxnRow(scr, "B2|B3", "maker"))(0))
        Assert.Equal("0", mc.FnDeleteUnAuthTXN("u1", TxnRow(scr, "B2|B3", "maker"))(0))
    End Sub

    ''' <summary>The text of the first element of that name in a result's XML.</summary>
    Private Shared Function Fetch(ByVal xml As String, ByVal name As String) As String
        ' First() throws when the element is absent, so a missing field fails the test at this
        ' lookup.
        Return System.Xml.Linq.XDocument.Parse(xml).Descendants(name).First().Value
    End Function
End Class
