Imports LORDETRA.FRW.TTDirectoryServices

Public Class DirectoryTests
    Private ReadOnly ds As New TTDirectoryServicesComponent
    ''' <summary>
    ''' xUnit builds a new instance for each test, so NewKey is called once per test. The directory
    ''' store is shared by the process and keyed by path, so the tests stay apart only as far as
    ''' these server paths differ.
    ''' </summary>
    Private ReadOnly server As String = "WinNT://" & NewKey("HOST")

    <Fact>
    Public Sub UsersAreCreatedFoundModifiedAndDeleted()
        ' Arguments are positional: full name, description, one skipped argument, then the
        ' password.
        Assert.True(ds.CreateUser(server, "alice", "Alice A", "Teller", , "pw1"))
        Assert.True(ds.CreateUser(server, "bob", "Bob B", "Clerk"))
        ' A duplicate user name gives False rather than an error.
        Assert.False(ds.CreateUser(server, "alice", "Again"))
        Assert.True(ds.FindUser(server, "alice"))
        Assert.False(ds.FindUser(server, "carol"))
        ' With a password, FindUser checks it as a logon. A wrong password gives False (next
        ' line), not an error.
        Assert.True(ds.FindUser(server, "alice", "pw1"))
        Assert.False(ds.FindUser(server, "alice", "wrong"))
        Dim details = ds.getUserDetails(server, "alice")
        Assert.Equal("Alice A", CStr(details(1)))
        Assert.Equal("Teller", CStr(details(2)))
        Assert.Null(ds.getUserDetails(server, "carol"))
        Assert.True(ds.ModifyUser(server, "alice", , "Head teller", "pw2"))
        ' Skipping the full name keeps "Alice A", and the details hold exactly these two values.
        Assert.Equal({"Alice A", "Head teller"}, ds.getUserDetails(server, "alice").Cast(Of String)())
        Assert.True(ds.FindUser(server, "alice", "pw2"))
        Assert.False(ds.FindUser(server, "alice", "pw1"))
        Assert.True(ds.DeleteUser(server, "bob"))
        Assert.False(ds.DeleteUser(server, "bob"))
        ' Without a group, UsersList lists every user under the server, and bob is gone after the
        ' delete above.
        Assert.Equal({"alice"}, ds.UsersList(server).Cast(Of String)())
    End Sub

    <Fact>
    Public Sub GroupsAreCreatedFilledEmptiedAndDeleted()
        ds.CreateUser(server, "alice", , , , "pw")
        ds.CreateUser(server, "bob", , , , "pw")
        Assert.False(ds.CreateGroup(server, ""))
        Assert.True(ds.CreateGroup(server, "tellers", "Cash desk"))
        Assert.True(ds.FindGroup(server, "tellers"))
        Assert.False(ds.FindGroup(server, "auditors"))
        ' FindGroup checks the entry's class, so a user's name is not found as a group.
        Assert.False(ds.FindGroup(server, "alice"))
        Dim members As New Collection
        members.Add("alice")
        members.Add("bob")
        Assert.True(ds.ModifyGroup(server, "tellers", "Front desk", members))
        Assert.False(ds.ModifyGroup(server, "auditors", "x", members))
        Assert.True(ds.FindUser(server, "bob", GroupName:="tellers"))
        Assert.Equal({"alice", "bob"}, ds.UsersList(server, "tellers").Cast(Of String)())
        Assert.Equal({"tellers"}, ds.GroupsList(server).Cast(Of String)())
        Dim leaving As New Collection
        leaving.Add("bob")
        Assert.True(ds.DeleteGroupUser(server, "tellers", leaving))
        Assert.False(ds.FindUser(server, "bob", GroupName:="tellers"))
        ' Removing a user who is no longer a member gives False.
        Assert.False(ds.DeleteGroupUser(server, "tellers", leaving))
        Assert.Equal({"alice"}, ds.UsersList(server, "tellers").Cast(Of String)())
        Assert.True(ds.FindUser(server, "alice", "pw", "tellers"))
        Assert.False(ds.FindUser(server, "bob", "pw", "tellers"))
        ' GroupName both creates the user and adds it to the group, so dave follows alice in the
        ' list.
        Assert.True(ds.CreateUser(server, "dave", GroupName:="tellers"))
        Assert.True(ds.FindUser(server, "dave"))
        Assert.Equal({"alice", "dave"}, ds.UsersList(server, "tellers").Cast(Of String)())
        Assert.True(ds.DeleteUser(server, "alice"))
        ' Deleting a user also takes it out of the groups it belonged to.
        Assert.False(ds.FindUser(server, "alice", GroupName:="tellers"))
        Dim groups As New Collection
        groups.Add("tellers")
        ' colGroupName adds bob back to tellers, which he left above.
        Assert.True(ds.ModifyUser(server, "bob", colGroupName:=groups))
        Assert.True(ds.FindUser(server, "bob", GroupName:="tellers"))
        Assert.True(ds.DeleteGroup(server, "tellers"))
        Assert.False(ds.FindGroup(server, "tellers"))
        ' With no groups left, GroupsList gives Nothing rather than an empty list.
        Assert.Null(ds.GroupsList(server))
    End Sub
End Class
