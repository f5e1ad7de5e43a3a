Imports System.IO
Imports LORDETRA.FRW.TTAuditTrail
Imports LORDETRA.FRW.TTDraft
Imports History = LORDETRA.FRW.TTHistory.TTHistory
Imports Sig = LORDETRA.FRW.TTSignature.TTSignature

''' <summary>
''' Exercises the draft, history, signature and audit-trail components against the live database.
''' Each test makes its own screen, customer or user key with NewKey, so rows from earlier runs do
''' not match its queries. Most by-key calls return a string array whose element 0 is "-1" on
''' success and "0" on failure; range calls return a Boolean or a DataSet. The history test first
''' needs a draft row and a SAM_Screen entry, because the primary key it snapshots is looked up
''' through that mapping. The event-log test points output at a temp directory through an
''' environment variable and clears the variable at the end.
''' </summary>
Public Class DraftHistoryTests

    <Fact>
    Public Sub ADraftIsInsertedUpdatedReadAndDeletedByKey()
        Dim draft As New DAL_Draft
        Dim scr = NewKey("S")
        ' The insert is checked only by its status, and the test has no key for the row yet, so it
        ' is found again through a date window that spans its creation time.
        Assert.Equal("-1", draft.FnInsertDraft("u1", scr, "M1", "BR1", "Code|Name", "<R><Code>1</Code></R>", "maker", "2026-12-01 10:00:00")(0))
        Dim ds = draft.FnGetDraftByDate(scr, "2026-12-01", "2026-12-02")
        Assert.Equal(1, ds.Tables(0).Rows.Count)
        ' PK_ID of the single row in the window is the key that every later by-key call in this
        ' test uses.
        Dim pk = CStr(ds.Tables(0).Rows(0)("PK_ID"))
        Assert.Equal("-1", draft.FnUpdateDraft("u1", pk, "Code", "<R><Code>2</Code></R>", "checker", "2026-12-01 11:00:00")(0))
        Dim got = draft.FnGetDraft("u1", pk)
        Assert.Equal("-1", got(0))
        ' The payload comes back escaped inside the result XML, so the updated value is matched in
        ' entity form; the update's user has also replaced the maker in CreatedBy.
        Assert.Contains("&lt;Code&gt;2&lt;/Code&gt;", got(1))
        Assert.Contains("<CreatedBy>checker</CreatedBy>", got(1))
        Assert.Equal("-1", draft.FnDeleteDraft("u1", pk)(0))
        ' Deleting the same key again finds no row, which is reported as status "0" with the text
        ' "Deletion Failed" rather than as an exception.
        Dim gone = draft.FnDeleteDraft("u1", pk)
        Assert.Equal("0", gone(0))
        Assert.Equal("Deletion Failed", gone(1))
    End Sub

    <Fact>
    Public Sub DraftsOfAScreenAreDeletedByDateRange()
        Dim draft As New DAL_Draft
        Dim scr = NewKey("S")
        ' The two drafts are a month apart, and the deletion window below covers only the first
        ' one's time.
        draft.FnInsertDraft("u1", scr, "M1", "BR1", "", "<a/>", "maker", "2026-11-01 10:00:00")
        draft.FnInsertDraft("u1", scr, "M2", "BR1", "", "<b/>", "maker", "2026-12-01 10:00:00")
        ' This overload takes a screen and a date range and returns a Boolean, unlike the by-key
        ' overload's status array.
        Assert.True(draft.FnDeleteDraft(scr, "2026-10-01", "2026-11-30"))
        ' A window spanning both drafts shows that exactly one row is left and that it is the
        ' later draft, M2.
        Dim left = draft.FnGetDraftByDate(scr, "2026-01-01", "2026-12-31")
        Assert.Equal(1, left.Tables(0).Rows.Count)
        Assert.Equal("M2", CStr(left.Tables(0).Rows(0)("MainVal")))
    End Sub

    <Fact>
    Public Sub AHistorySnapshotIsInsertedLinkedReadAndDeleted()
        Dim draft As New DAL_Draft
        Dim hist As New History
        Dim scr = NewKey("S")
        Dim main = NewKey("M")
        draft.FnInsertDraft("u1", scr, main, "BR1", "", "<x/>", "maker", "2026-12-01 10:00:00")
        ' FnGetPKID resolves the key through SAM_Screen, which maps the screen to a table and to
        ' the column holding the main value, so that mapping is inserted directly before the
        ' lookup.
        Scalar("INSERT INTO SAM_Screen (ScrID, TblName, MainValCol) VALUES (@p0, 'SAM_Draft', 'MainVal')", scr)
        Dim pk = CStr(hist.FnGetPKID(scr, "SAM_Draft", main).Tables(0).Rows(0)(0))
        ' The first insert passes no history key and gets the new key back as element 2; passing
        ' that key to later inserts adds snapshots under the same entry.
        Dim ins = hist.FnInsertHistory("u1", pk, "SAM_Draft", main, "maker", "I", "2026-12-01 10:00:00")
        Assert.Equal("-1", ins(0))
        Dim key = ins(2)
        Assert.Equal("-1", hist.FnInsertHistory("u1", pk, "SAM_Draft", main, "checker", "U", "2026-12-01 11:00:00", key)(0))
        Dim got = hist.FnGetHistory(key)
        Assert.Equal("-1", got(0))
        Assert.Contains("<OprtnTag>I</OprtnTag>", got(1))
        Assert.Contains("<OprtnTag>U</OprtnTag>", got(1))
        ' The snapshot carries the source table's XML escaped, which is why the table tag is
        ' matched in entity form.
        Assert.Contains("&lt;SAM_Draft&gt;", got(1))
        ' An unknown primary key such as -5 makes the insert report "0".
        Assert.Equal("0", hist.FnInsertHistory("u1", "-5", "SAM_Draft", main, "maker", "I", "2026-12-01")(0))
        ' FuncInitComp runs before the date-range delete; the by-key calls above ran without it.
        hist.FuncInitComp()
        Assert.True(hist.FuncDeleteHistory(scr, "2026-12-01", "2026-12-02"))
        ' After the range delete, a read by key gives status "0" with the literal text "Nothing"
        ' instead of XML.
        Dim none = hist.FnGetHistory(key)
        Assert.Equal("0", none(0))
        Assert.Equal("Nothing", none(1))
    End Sub

    ''' <summary>
    ''' Builds a signature component with the configured connection string and the temp directory as
    ''' application path, then initialises it; each signature test starts from a fresh one.
    ''' </summary>
    Private Function NewSignature() As Sig
        Dim signature As New Sig
        signature.propCnnString = New LORDETRA.FRW.CBS_Config.CBS_Config().GetCnStr()
        signature.propAppPath = Path.GetTempPath()
        signature.FuncInitComp()
        Return signature
    End Function

    <Fact>
    Public Sub ASignatureGoesToTheDatabaseAndComesBackOnBothProviders()
        Dim signature = NewSignature()
        Dim cust = NewKey("C")
        Dim bytes As Byte() = {1, 2, 3, 255}
        signature.propStorageType = "1"
        Assert.Equal("1", signature.propStorageType)
        ' A storage type of 0 is rejected with False even though bytes are supplied; the property
        ' set above is only checked to round-trip.
        Assert.False(signature.SendSignature(0, cust, "none", , bytes))
        ' A pool of its own: once each call closes its connection, one session serves them all.
        signature.propCnnString &= ";Application Name=signature"
        ' Counted before any signature call, so the check after the loop allows exactly one new
        ' server session across the four send and get calls on both providers.
        Dim sessions = CLng(Scalar("SELECT COUNT(*) FROM information_schema.PROCESSLIST"))
        ' Each provider writes and reads the same bytes, 255 included, under its own name key, so
        ' a provider that altered the blob would fail the equality.
        For Each dbType In {Sig.udtDBType.OLE, Sig.udtDBType.SQL}
            Assert.True(signature.SendSignature(Sig.udtStorageType.Database, cust, dbType.ToString(), dbType, bytes))
            Dim ds = signature.getSignature(Sig.udtStorageType.Database, cust, dbType.ToString(), dbType)
            Assert.Equal(bytes, CType(ds.Tables(0).Rows(0)(0), Byte()))
        Next
        Assert.Equal(sessions + 1, CLng(Scalar("SELECT COUNT(*) FROM information_schema.PROCESSLIST")))
    End Sub

    <Fact>
    Public Sub ASignatureFileIsWrittenAndNeverOverwritten()
        Dim signature = NewSignature()
        Dim file = Path.Combine(Path.GetTempPath(), NewKey("sig") & ".bin")
        Assert.True(signature.SendSignature(Sig.udtStorageType.File, File:={7, 8}, FilePath:=file))
        ' A second send to a path that already exists returns False and leaves the first contents,
        ' {7, 8}, in place.
        Assert.False(signature.SendSignature(Sig.udtStorageType.File, File:={9}, FilePath:=file))
        Assert.Equal(New Byte() {7, 8}, IO.File.ReadAllBytes(file))
    End Sub

    <Fact>
    Public Sub AuditRowsAreWrittenToTheDatabase()
        Dim audit As New DAL_AuditTrial
        Dim user = NewKey("U")
        Assert.True(audit.InsertAudit("u1", "LOGIN", user, "SCR1", "2026-12-01 10:00", "View"))
        Assert.True(audit.FnCallFrmUIInsertAudit("u1", "LOGIN", user, "SCR2", "2026-12-01", "Edit"))
        ' Both entry points write one row each to SAM_AuditLog under a fresh user id, so a count
        ' of 2 shows that neither write was dropped.
        Assert.Equal(2L, CLng(Scalar("SELECT COUNT(*) FROM SAM_AuditLog WHERE UserId = @p0", user)))
        ' The stored OprnTime for the UI call is expected to begin with the given date followed by
        ' two spaces.
        Assert.StartsWith("2026-12-01  ", CStr(Scalar("SELECT OprnTime FROM SAM_AuditLog WHERE UserId = @p0 AND ResID = 'SCR2'", user)))
    End Sub

    <Fact>
    Public Sub UpdateEventLogAppendsEntriesAndRegistersItsSource()
        Dim dir = Path.Combine(Path.GetTempPath(), NewKey("ev"))
        Directory.CreateDirectory(dir)
        Environment.SetEnvironmentVariable("LORDETRA_EVENTLOG_DIR", dir)
        ' The directory holds both the log and sources.txt, whose existing mapping of the source
        ' to Application must be rewritten by UpdateEventLog.
        File.WriteAllText(Path.Combine(dir, "sources.txt"), "RCBS=Application" & vbLf)
        Dim audit As New DAL_AuditTrial
        Assert.True(audit.UpdateEventLog("LOGIN", "alice", "BR1", "", "Deposit", "Save"))
        ' The second call's result is not asserted; only its entry in the file matters, showing
        ' that entries are appended after the first.
        audit.UpdateEventLog("LOGOUT", "bob", "BR2", "", "Loans", "Close")
        Dim text = File.ReadAllText(Path.Combine(dir, "Audit Trial.log"))
        ' Each field is written as a padded label, three spaces and the value, with CRLF between
        ' fields.
        Assert.Contains("Access Type     :   LOGIN" & vbCrLf & "User Name       :   alice" & vbCrLf & "Branch Name     :   BR1", text)
        Assert.Contains("Screen Name     :   Deposit" & vbCrLf & "Operation       :   Save", text)
        Assert.Contains("User Name       :   bob", text)
        Dim sources = File.ReadAllText(Path.Combine(dir, "sources.txt"))
        Assert.Contains("RCBS=Audit Trial", sources)
        Assert.DoesNotContain("RCBS=Application", sources)
        ' Cleared so that the redirect does not carry over into tests that run later in the same
        ' process.
        Environment.SetEnvironmentVariable("LORDETRA_EVENTLOG_DIR", Nothing)
    End Sub
End Class
