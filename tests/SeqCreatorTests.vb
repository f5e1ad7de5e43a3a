Imports System.Data.OleDb
Imports LORDETRA.FRW.TTSeqCreator
Imports TTDataAccess.FRW.TTDataAccess

''' <summary>
''' Tests the sequence creator, which keeps a keyed counter in the database and formats its values
''' with a prefix and suffix, optionally per branch. The usual order is initialise, then
''' GetNextValue to preview a value, then SetNextValue to store it; GetCurrentValue reads the last
''' stored value. NewSeq calls FuncInitComp before handing the object out, and each test uses a
''' fresh key. The DAComCon variant takes an extra unique id and returns XML strings instead of
''' rows.
''' </summary>
Public Class SeqCreatorTests

    Private Function NewSeq() As clsDAL_SeqCreator
        Dim seq As New clsDAL_SeqCreator
        seq.FuncInitComp()
        Return seq
    End Function

    <Fact>
    Public Sub InitialiseDrawAndStoreTheNextValue()
        Dim seq = NewSeq()
        Dim p = NewKey()
        ' Initialising returns 1 when it creates the sequence and 0 when one already exists under
        ' that key.
        Assert.Equal(1S, seq.InitializeSeqProperties(p, 5S, 2S, 0S, "INV", "/A", "2026"))
        Assert.Equal(0S, seq.InitializeSeqProperties(p, 5S, 2S, 0S, "INV", "/A", "2026"))
        ' With start 5 and step 2 the first value is the start itself, INV5/A, and storing it
        ' while no one else has stored a value gives Changed "0".
        Dim nxt = seq.GetNextValue(p)
        Assert.Equal("INV5/A", CStr(nxt("Value")))
        Assert.Equal("0", CStr(seq.SetNextValue(nxt, p)("Changed")))
        Assert.Equal("INV5/A", CStr(seq.GetCurrentValue(p)("Value")))
        ' A prefix and suffix passed to a call replace the stored ones; the next value advances by
        ' the step to 7, while the current value stays 5.
        Assert.Equal("X7Y", CStr(seq.GetNextValue(p, "X", "Y")("Value")))
        Assert.Equal("X5Y", CStr(seq.GetCurrentValue(p, "X", "Y")("Value")))
    End Sub

    <Fact>
    Public Sub SetNextValueGivesTheFreshValueWhenTheCallersIsTaken()
        Dim seq = NewSeq()
        Dim p = NewKey()
        ' The same key gets an unbranched counter and a BR1 counter starting at 500; the two are
        ' kept apart, as the last two assertions show.
        seq.InitializeSeqProperties(p, 1S, 1S, 0S, "", "", "2026", "", "", 40000)
        seq.InitializeSeqProperties(p, 500S, 1S, 0S, "", "", "2026", "", "BR1")
        seq.SetNextValue(seq.GetNextValue(p), p)
        ' The stale preview is taken before another caller stores 500, so SetNextValue with it
        ' reports Changed "1" and hands back the fresh value 501, which is also what gets stored.
        Dim stale = seq.GetNextValue(p, "BR1")
        seq.SetNextValue(seq.GetNextValue(p, "BR1"), p, "BR1")
        Dim result = seq.SetNextValue(stale, p, "BR1")
        Assert.Equal("1", CStr(result("Changed")))
        Assert.Equal("501", CStr(result("Value")))
        Assert.Equal("501", CStr(seq.GetCurrentValue(p, "BR1")("Value")))
        ' The branch calls leave the unbranched counter untouched.
        Assert.Equal("40001", CStr(seq.GetCurrentValue(p)("Value")))
    End Sub

    <Fact>
    Public Sub PropertiesChangeAndTheMaximumStopsTheSequence()
        Dim seq = NewSeq()
        Dim p = NewKey()
        ' With 9 as the last initialise argument the next value comes out as 10, matching the
        ' maximum set by the change below.
        seq.InitializeSeqProperties(p, 1S, 1S, 0S, "A", "", "2026", "12", "", 9)
        Assert.Equal(1S, seq.ChangeSeqProperties(p, 1S, 1S, 10S, "B", "", "2027"))
        Dim props = seq.GetSeqProperties(p)
        Assert.Single(props)
        Assert.Equal("B", CStr(props(0)("Prefix")))
        Assert.Equal(10, CInt(props(0)("Maximum")))
        ' B10 reaches the maximum; once it is stored, both a preview and a repeated store return
        ' an empty value with "Maximum Value Exceeded".
        Assert.Equal("B10", CStr(seq.GetNextValue(p)("Value")))
        Dim taken = seq.GetNextValue(p)
        seq.SetNextValue(taken, p)
        Dim over = seq.GetNextValue(p)
        Assert.Equal("", CStr(over("Value")))
        Assert.Equal("Maximum Value Exceeded", CStr(over("ErrMsg")))
        Assert.Equal("Maximum Value Exceeded", CStr(seq.SetNextValue(taken, p)("ErrMsg")))
        ' A key padded to 60 characters makes the database reject the lookup, and the
        ' MySqlConnector exception reaches the caller.
        Assert.Throws(Of MySqlConnector.MySqlException)(Function() seq.GetSeqProperties(p.PadRight(60, "x"c)))
    End Sub

    <Fact>
    Public Sub DAComConSequencePadsAndStoresByUniqueId()
        Dim seq As New DAComCon_SeqCreator
        Dim p = NewKey()
        Dim uid = NewKey("U")
        ' The last argument 4 pads the numeric part to four digits, so start 7 becomes 0007 and,
        ' with the prefix, N0007.
        Assert.NotEqual(0S, seq.InitializeSeqProperties(uid, p, 7S, 1S, 0S, "N", "", "2026", "", "BR1", 0, 4))
        Dim nxt = seq.GetNextValue(uid, p, "BR1")
        Assert.Contains("<Value>N0007</Value>", nxt)
        Assert.Contains("<ClientVal>0007</ClientVal>", nxt)
        ' SetNextValue takes the value as text, here 7, and reports it back as CurrentVal.
        Assert.Contains("<CurrentVal>7</CurrentVal>", seq.SetNextValue(uid, "7", p, "", "BR1"))
        Assert.Contains("<Value>Q0008R</Value>", seq.GetNextValue(uid, p, "Q", "R", "BR1"))
        Assert.Contains("<CurrentVal>7</CurrentVal>", seq.GetCurrentValue(uid, p, "BR1"))
        ' Lowering the maximum to 7, the value already stored, makes the next preview exceed it.
        Assert.Equal(1S, seq.ChangeSeqProperties(uid, p, 7S, 1S, 7S, "N", "", "2026"))
        Assert.Contains("Maximum Value Exceeded", seq.GetNextValue(uid, p, "BR1"))
    End Sub

    <Fact>
    Public Sub AProcedureRunsThroughAnOleDbConnection()
        Dim seq = NewSeq()
        Dim p = NewKey()
        seq.InitializeSeqProperties(p, 3S, 1S, 0S, "", "", "2026")
        Dim cn As New OleDbConnection
        Dim db As New DataAccess
        Assert.True(db.FuncOpenConnection(New LORDETRA.FRW.CBS_Config.CBS_Config().GetCnStr(), cn))
        Dim col As New Collection
        col.Add(p)
        ' The stored procedure is called through the generic data-access layer over OleDb, with
        ' its parameters passed by position in a Collection.
        Dim reader = db.FuncExecuteSP(cn, "SeqInit_GetCurrentValue", col, DataAccess.UdtCnnType.DATA_READER)
        Assert.IsType(Of OleDbDataReader)(reader)
        Assert.True(reader.Read())
        ' Column 1 of the reader holds the current value, 3, the start given at initialisation.
        Assert.Equal(3, CInt(reader(1)))
        ' The connection was opened by FuncOpenConnection on the caller's object, so the test
        ' closes it.
        cn.Close()
    End Sub
End Class
