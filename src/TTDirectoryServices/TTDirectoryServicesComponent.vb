' Manages users and groups in a directory through System.DirectoryServices: creating, finding,
' changing, deleting and listing them. Every public method opens a fresh DirectoryEntry from the
' ServerName path and keeps no state between calls, so the methods can be called in any order.
' Several operations first call FindGroup or FindUser, which turn chosen error numbers into False,
' and then look the entry up again before acting. Property and membership changes go through ADSI
' calls made with Invoke. Most failures are raised again with Err.Raise(Err.Number), which keeps
' the number but not the original exception.
Imports System.DirectoryServices

Namespace TTDirectoryServices
Public Class TTDirectoryServicesComponent

#Region "User Operations"

    Public Function CreateUser(ByVal ServerName As String, _
                               ByVal UserName As String, _
                               Optional ByVal FullName As String = "", _
                               Optional ByVal Description As String = "", _
                               Optional ByVal GroupName As String = "", _
                               Optional ByVal Password As String = "") As Boolean

        Dim de As DirectoryEntry
        Dim GrpName As String
        Dim newUser As DirectoryEntry
        Dim GroupDir As DirectoryEntry

        Try
            de = New DirectoryEntry(ServerName)
            ' A group name that FindGroup cannot find is not an error: the user is still created,
            ' just without a group.
            If GroupName <> "" Then
                If FindGroup(ServerName, GroupName) = True Then
                    GrpName = GroupName
                    GroupDir = de.Children.Find(GroupName, "group")
                Else
                    GrpName = "user"
                End If
            Else
                GrpName = "user"
            End If

            ' The entry class is always "user". When a Password is given, it is set before
            ' CommitChanges. A found group gets the new user as a member.
            If Password <> "" Then
                newUser = de.Children.Add(UserName, "user")
                newUser.Invoke("SetPassword", New Object() {Password})
            ElseIf Password = "" Then
                newUser = de.Children.Add(UserName, "user")
            End If

            ' Full name and description are written even when empty, and both Put calls come
            ' before CommitChanges so they are saved with the new entry.
            newUser.Invoke("Put", New Object() {"fullname", FullName})
            newUser.Invoke("Put", New Object() {"Description", Description})
            newUser.CommitChanges()
            If Not IsNothing(GroupDir) Then
                ' The user is added to the group by its Path after its own CommitChanges, so the
                ' group refers to an entry that already exists.
                GroupDir.Invoke("Add", New Object() {newUser.Path})
                GroupDir.CommitChanges()
            End If

            CreateUser = True

        Catch ex As Exception
            ' Only this one error number maps to False. Any other failure is raised again,
            ' including one from the group add after the user was committed.
            If Err.Number = -2147022672 Then
                CreateUser = False
            Else
                Err.Raise(Err.Number)
            End If
        End Try
    End Function

#End Region

    Public Function DeleteUser(ByVal ServerName As String, _
                              ByVal UserName As String) As Boolean
        Dim de As DirectoryEntry
        Dim adEntries As DirectoryEntries
        Dim deUser As DirectoryEntry
        Try
            de = New DirectoryEntry(ServerName)
            adEntries = de.Children

            ' FindUser with no password or group looks for a user-class entry and returns False
            ' for its two not-found numbers, so a missing user gives False instead of an error.
            ' The second Find has no class filter.
            If FindUser(ServerName, UserName) Then
                deUser = adEntries.Find(UserName)
                adEntries.Remove(deUser)
                DeleteUser = True
            Else
                DeleteUser = False
            End If

        Catch ex As Exception
            Err.Raise(Err.Number)
        End Try
    End Function

    ''' <summary>
    ''' Only a non-empty FullName, Description or Password changes the entry, and the user is added
    ''' to each group of colGroupName. A missing UserName makes Find throw, and that error is raised
    ''' again.
    ''' </summary>
    Public Function ModifyUser(ByVal ServerName As String, _
                               ByVal UserName As String, _
                               Optional ByVal FullName As String = "", _
                               Optional ByVal Description As String = "", _
                               Optional ByVal Password As String = "", _
                               Optional ByVal colGroupName As Collection = Nothing) As Boolean
        Dim de As DirectoryEntry
        Dim UserDir As DirectoryEntry
        Dim GroupDir As DirectoryEntry
        Dim I As Integer
        Try
            de = New DirectoryEntry(ServerName)

            ' Because a missing name already throws in Find, the Name test only decides whether to
            ' proceed. If it fails, ModifyUser returns its default False.
            UserDir = de.Children.Find(UserName)
            If UserDir.Name <> "" Then
                If Password <> "" Then
                    UserDir.Invoke("SetPassword", New Object() {Password})
                End If
                If FullName <> "" Then UserDir.Invoke("Put", New Object() {"fullname", FullName})
                If Description <> "" Then UserDir.Invoke("Put", New Object() {"Description", Description})
                UserDir.CommitChanges()
                ' Group additions happen after the user's properties are committed, and each group
                ' is committed on its own. A failing group lookup therefore leaves earlier groups
                ' and the property changes in place.
                If Not IsNothing(colGroupName) Then
                    For I = 1 To colGroupName.Count
                        GroupDir = de.Children.Find(CStr(colGroupName(I)), "group")
                        GroupDir.Invoke("Add", New Object() {UserDir.Path})
                        GroupDir.CommitChanges()
                    Next
                End If
                ModifyUser = True
            End If
        Catch ex As Exception
            Err.Raise(Err.Number)

        End Try

    End Function

#Region "Group Operations"

    Public Function FindGroup(ByVal ServerName As String, _
            ByVal GroupName As String) As Boolean

        Dim de As DirectoryEntry
        Dim GroupDir As DirectoryEntry

        Try
            de = New DirectoryEntry(ServerName)
            ' Find is restricted to the group class. A missing group throws, and the Catch turns
            ' that one error number into False.
            GroupDir = de.Children.Find(GroupName, "group")

            If GroupDir.Name <> "" Then
                FindGroup = True
            Else
                FindGroup = False
            End If

        Catch ex As Exception
            If Err.Number = -2147022676 Then
                FindGroup = False
            Else
                Err.Raise(Err.Number)
            End If
        End Try
    End Function

#End Region

    Public Function FindUser(ByVal ServerName As String, _
                             ByVal UserName As String, _
                             Optional ByVal Password As String = "", _
                             Optional ByVal GroupName As String = "") As Boolean

        Dim de As DirectoryEntry
        Dim User As DirectoryEntry
        Dim newUser As DirectoryEntry
        Dim result As SearchResult
        Dim search As DirectorySearcher
        Dim group As DirectoryEntry
        Dim members As Object
        Dim member As Object
        Dim memberEntry As DirectoryEntry

        Try
            de = New DirectoryEntry(ServerName)
            ' False is set first, so every path that does not reach a True assignment returns
            ' False.
            FindUser = False

            ' There are four cases. With a group and a password, a credential bind is followed by
            ' a membership check. With a group only, its members are scanned. With a password
            ' only, a credential bind is made. Otherwise a user-class lookup is done.
            If GroupName <> "" Then
                If Password <> "" Then
                    newUser = New DirectoryEntry(ServerName, UserName, Password)
                    search = New DirectorySearcher(newUser)
                    search.Filter = "(SAMAccountName=" & EscapeLdapFilterValue(UserName) & ")"
                    result = search.FindOne()
                    ' Once the bind and search succeed, the result is that of the membership check.
                    FindUser = FindUser(ServerName, UserName, , GroupName)
                Else
                    ' The group is found without a class filter. The ADSI members call returns the
                    ' member objects, and each is wrapped in a DirectoryEntry to read its Name. An
                    ' empty group leaves the result False.
                    group = de.Children.Find(GroupName)
                    members = group.Invoke("members", Nothing)

                    For Each member In members
                        memberEntry = New DirectoryEntry(member)

                        If memberEntry.Name = UserName Then
                            FindUser = True
                            Exit For
                        Else
                            FindUser = False
                        End If

                    Next

                End If

            Else
                ' With only a password, True depends on the credential bind and FindOne completing
                ' without error. A bind or search failure goes to the Catch.
                If Password <> "" Then
                    newUser = New DirectoryEntry(ServerName, UserName, Password)
                    search = New DirectorySearcher(newUser)
                    search.Filter = "(SAMAccountName=" & EscapeLdapFilterValue(UserName) & ")"
                    result = search.FindOne()
                    FindUser = True
                Else
                    User = de.Children.Find(UserName, "user")
                    If User.Name <> "" Then
                        FindUser = True
                    Else
                        FindUser = False
                    End If
                End If
            End If

        Catch ex As Exception
            ' Two error numbers count as not found and return False. All others are raised again
            ' by number.
            If Err.Number = -2147023570 Then
                FindUser = False
            ElseIf Err.Number = -2147022675 Then
                FindUser = False
            Else
                Err.Raise(Err.Number)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Escapes LDAP filter special characters into a backslash plus two hex digits. The backslash
    ''' is replaced first so the backslashes added by later replacements are not escaped again.
    ''' Example: a*(b gives a\2a\28b, and Nothing gives an empty string.
    ''' </summary>
    Private Shared Function EscapeLdapFilterValue(ByVal Value As String) As String
        If Value Is Nothing Then Return ""
        Return Value.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(Chr(0), "\00")
    End Function

    Public Function CreateGroup(ByVal ServerName As String, _
                                ByVal GroupName As String, _
                                Optional ByVal Description As String = "", _
                                Optional ByVal colUsers As Collection = Nothing) As Boolean
        Dim de As DirectoryEntry
        Dim GroupDir As DirectoryEntry
        Try
            de = New DirectoryEntry(ServerName)
            ' An empty GroupName returns False without touching the directory. Otherwise the group
            ' is added, its description is written even when empty, and the entry is committed.
            If GroupName <> "" Then
                GroupDir = de.Children.Add(GroupName, "group")
                GroupDir.Invoke("Put", New Object() {"description", Description})
                GroupDir.CommitChanges()
                CreateGroup = True
            Else
                CreateGroup = False
            End If
        Catch ex As Exception
            Err.Raise(Err.Number)
        End Try
    End Function

    Public Function DeleteGroup(ByVal ServerName As String, _
                                ByVal GroupName As String) As Boolean
        Dim de As DirectoryEntry
        Dim adEntries As DirectoryEntries
        Dim deGroup As DirectoryEntry
        Try
            de = New DirectoryEntry(ServerName)
            If GroupName <> "" Then
                adEntries = de.Children
                ' A group that FindGroup does not find is skipped, yet the function still returns
                ' True for any non-empty name.
                If FindGroup(ServerName, GroupName) Then
                    deGroup = adEntries.Find(GroupName)
                    adEntries.Remove(deGroup)
                End If
                DeleteGroup = True
            Else
                DeleteGroup = False
            End If

        Catch ex As Exception
            Err.Raise(Err.Number)
        End Try
    End Function

    Public Function ModifyGroup(ByVal ServerName As String, _
                                ByVal GroupName As String, _
                                Optional ByVal Description As String = "", _
                                Optional ByVal colUsersList As Collection = Nothing) As Boolean
        'Remember Thet the FindUser Function has to be called after Modification 
        'If required
        Dim de As DirectoryEntry
        Dim GroupDir As DirectoryEntry
        Dim I As Integer

        Dim newUser As DirectoryEntry
        Try
            de = New DirectoryEntry(ServerName)

            ' Returns False when the group is not found. Otherwise the description is written,
            ' users found by name without a class filter are added, and one CommitChanges follows.
            If FindGroup(ServerName, GroupName) = True Then
                GroupDir = de.Children.Find(GroupName, "group")
                GroupDir.Invoke("Put", New Object() {"Description", Description})

                If Not IsNothing(colUsersList) Then
                    For I = 1 To colUsersList.Count
                        newUser = de.Children.Find(CStr(colUsersList(I)))
                        GroupDir.Invoke("Add", New Object() {newUser.Path})
                    Next
                End If

                GroupDir.CommitChanges()

                ModifyGroup = True
            Else
                ModifyGroup = False
            End If
        Catch ex As Exception
            Err.Raise(Err.Number)
        End Try
    End Function

#Region "User Group Operations"
    Public Function DeleteGroupUser(ByVal ServerName As String, _
                                    ByVal GroupName As String, _
                                    ByVal colUserList As Collection) As Boolean
        'Remember Thet the FindUser Function has to be called after Deleting User 
        'From the Group

        Dim de As DirectoryEntry
        Dim GroupDir As DirectoryEntry
        Dim I As Integer

        Dim newUser As DirectoryEntry

        Try
            DeleteGroupUser = False
            de = New DirectoryEntry(ServerName)
            GroupDir = de.Children.Find(GroupName, "group")
            If GroupDir.Name <> "" Then
                If Not IsNothing(colUserList) Then
                    ' The result is overwritten on each pass, so it reflects only the last user.
                    ' For the list a, b where only a is a member, a is removed but False is
                    ' returned. A missing or empty list also returns False.
                    For I = 1 To colUserList.Count
                        ' FindUser with a GroupName checks membership by scanning the group's
                        ' members by name.
                        If FindUser(ServerName, CStr(colUserList(I)), , GroupName) = True Then
                            newUser = de.Children.Find(CStr(colUserList(I)))
                            GroupDir.Invoke("Remove", New Object() {newUser.Path})
                            DeleteGroupUser = True
                        Else
                            DeleteGroupUser = False
                        End If
                    Next
                End If
            End If

        Catch ex As Exception
            Err.Raise(Err.Number)
        End Try
    End Function
#End Region

#Region "Enumerating Operations"
    ' ENUMERATE USERS AND GROUPS IN DOMAIN LDAP
    ' ENUMERATE USERS OF A GROUP

    Public Function UsersList(ByVal ServerName As String, _
                              Optional ByVal GroupName As String = "") As Collection

        Dim de As DirectoryEntry
        Dim colUserList As Collection
        Dim GroupDir As DirectoryEntry
        Dim colValue As Object
        Dim colValues As Object
        Dim newUser As DirectoryEntry
        Dim search As DirectorySearcher
        Dim result As SearchResult
        Dim results As SearchResultCollection
        Dim dirEntry As DirectoryEntry
        Dim nameValue As Object

        Try
            de = New DirectoryEntry(ServerName)

            colUserList = New Collection

            ' With a group name, the names of its members are returned. If the group's Name is
            ' empty the function returns Nothing, since UsersList is assigned only inside that
            ' test.
            If GroupName <> "" Then
                GroupDir = de.Children.Find(GroupName)
                If GroupDir.Name <> "" Then
                    colValues = GroupDir.Invoke("members", Nothing)
                    For Each colValue In colValues
                        newUser = New DirectoryEntry(colValue)
                        colUserList.Add(newUser.Name)
                    Next
                    UsersList = colUserList
                End If

            Else
                ' Without a group, a subtree search for objectClass user collects every value of
                ' each result's name property. No matches give an empty collection rather than
                ' Nothing.
                de.RefreshCache()

                search = New DirectorySearcher(de)
                search.Filter = "(&(objectClass=user))"
                search.SearchScope = SearchScope.Subtree

                results = search.FindAll()

                If results.Count <> 0 Then
                    For Each result In results
                        dirEntry = result.GetDirectoryEntry
                        ' Each value of the name property is added, so a result with no name value
                        ' adds nothing.
                        For Each nameValue In dirEntry.Properties("name")
                            colUserList.Add(nameValue.ToString)
                        Next
                    Next
                End If

                UsersList = colUserList
            End If

        Catch ex As Exception
            Err.Raise(Err.Number)

        End Try

    End Function

    Public Function GroupsList(ByVal ServerName As String) As Collection

        Dim de As DirectoryEntry
        Dim colGroupList As Collection
        Dim search As DirectorySearcher
        Dim result As SearchResult
        Dim results As SearchResultCollection
        Dim dirEntry As DirectoryEntry

        Try
            de = New DirectoryEntry(ServerName)

            colGroupList = New Collection

            ' The search runs from a second entry on the same path, refreshed first, and each
            ' result's entry Name is what is collected.
            dirEntry = New DirectoryEntry(ServerName)

            dirEntry.RefreshCache()

            search = New DirectorySearcher(dirEntry)
            search.Filter = "(&(objectClass=group))"
            search.SearchScope = SearchScope.Subtree

            results = search.FindAll()

            ' GroupsList is assigned only when the search found at least one group, so zero groups
            ' return Nothing. UsersList, by contrast, returns an empty collection.
            If results.Count <> 0 Then

                For Each result In results
                    dirEntry = result.GetDirectoryEntry
                    colGroupList.Add(dirEntry.Name)
                Next

                GroupsList = colGroupList

            End If

        Catch ex As Exception
            Err.Raise(Err.Number)

        End Try
    End Function

    Public Function getUserDetails(ByVal ServerName As String, _
                                   ByVal UserName As String) As Collection

        Dim de As DirectoryEntry
        Dim User As DirectoryEntry
        Dim colUserDetails As Collection

        Try
            de = New DirectoryEntry(ServerName)
            User = de.Children.Find(UserName, "user")

            colUserDetails = New Collection

            ' The collection is 1-based: item 1 holds the full name and item 2 the description,
            ' each read through the ADSI get call.
            colUserDetails.Add(User.Invoke("get", New Object() {"fullname"}))
            colUserDetails.Add(User.Invoke("get", New Object() {"Description"}))

            getUserDetails = colUserDetails

        Catch ex As Exception
            ' The same two not-found numbers as in FindUser give Nothing; other errors are raised
            ' again.
            If Err.Number = -2147023570 Then
                getUserDetails = Nothing
            ElseIf Err.Number = -2147022675 Then
                getUserDetails = Nothing
            Else
                Err.Raise(Err.Number)
            End If
        End Try
    End Function

#End Region

End Class
End Namespace
