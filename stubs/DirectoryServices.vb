' Stand-in for the Windows directory (System.DirectoryServices over ADSI), which this OS does not
' have: a plain in-memory directory of users and groups, kept for the life of the process, under
' the path that the caller binds to. A child's Path is that path, "/", and its Name. Errors are
' raised with Err.Raise under the numbers that the directory reports to Visual Basic on its own
' host. Only the members that the project calls are here.
Imports System.Collections.ObjectModel
Imports System.Text.RegularExpressions

Namespace System.DirectoryServices

    Public Enum SearchScope
        Base
        OneLevel
        Subtree
    End Enum

    ''' <summary>One user or group as the directory holds it.</summary>
    Friend Class DirectoryNode
        Public Name As String
        Public SchemaClassName As String
        Public Password As String = ""
        Public ReadOnly Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Members As New List(Of String)
    End Class

    Public Class DirectoryEntry
        Friend Const ErrUserExists As Integer = -2147022672
        Friend Const ErrUserNotFound As Integer = -2147022675
        Friend Const ErrGroupNotFound As Integer = -2147022676
        Friend Const ErrLogonFailure As Integer = -2147023570

        ' Every committed entry by its Path.
        Friend Shared ReadOnly Store As New Dictionary(Of String, DirectoryNode)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly strPath As String
        Friend ReadOnly Node As DirectoryNode
        Friend ReadOnly BindUser As String
        Friend ReadOnly BindPassword As String

        Public Sub New(ByVal path As String)
            strPath = path
            Store.TryGetValue(path, Node)
        End Sub

        Public Sub New(ByVal path As String, ByVal username As String, ByVal password As String)
            Me.New(path)
            BindUser = username
            BindPassword = password
        End Sub

        Friend Sub New(ByVal path As String, ByVal newNode As DirectoryNode)
            strPath = path
            Node = newNode
        End Sub

        Public ReadOnly Property Path As String
            Get
                Return strPath
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return strPath.Substring(strPath.LastIndexOf("/"c) + 1)
            End Get
        End Property

        Public ReadOnly Property Children As DirectoryEntries
            Get
                Return New DirectoryEntries(Me)
            End Get
        End Property

        ''' <summary>The values of one property; "name" is the entry's Name.</summary>
        Public ReadOnly Property Properties(ByVal propertyName As String) As IEnumerable
            Get
                If String.Equals(propertyName, "name", StringComparison.OrdinalIgnoreCase) Then Return New Object() {Name}
                If Node IsNot Nothing AndAlso Node.Values.ContainsKey(propertyName) Then Return New Object() {Node.Values(propertyName)}
                Return New Object() {}
            End Get
        End Property

        ''' <summary>SetPassword, Put and get work on the entry; members, Add and Remove on a group's members by Path.</summary>
        Public Function Invoke(ByVal methodName As String, ByVal ParamArray args As Object()) As Object
            Select Case methodName.ToLowerInvariant()
                Case "setpassword"
                    Node.Password = CStr(args(0))
                Case "put"
                    Node.Values(CStr(args(0))) = args(1)
                Case "get"
                    If Node.Values.ContainsKey(CStr(args(0))) Then Return Node.Values(CStr(args(0)))
                Case "members"
                    Return Node.Members.ToArray()
                Case "add"
                    If Not Node.Members.Contains(CStr(args(0))) Then Node.Members.Add(CStr(args(0)))
                Case "remove"
                    Node.Members.Remove(CStr(args(0)))
                Case Else
                    Throw New NotSupportedException(methodName)
            End Select
            Return Nothing
        End Function

        ''' <summary>Stores a new entry; a name that another entry already holds is refused.</summary>
        Public Sub CommitChanges()
            Dim existing As DirectoryNode = Nothing
            If Not Store.TryGetValue(strPath, existing) Then
                Store.Add(strPath, Node)
            ElseIf existing IsNot Node Then
                Err.Raise(ErrUserExists)
            End If
        End Sub

        ''' <summary>The entries are read live from the store, so there is no cache to load.</summary>
        Public Sub RefreshCache()
        End Sub
    End Class

    Public Class DirectoryEntries
        Private ReadOnly parent As DirectoryEntry

        Friend Sub New(ByVal parentEntry As DirectoryEntry)
            parent = parentEntry
        End Sub

        ''' <summary>A new entry, stored once CommitChanges is called.</summary>
        Public Function Add(ByVal name As String, ByVal schemaClassName As String) As DirectoryEntry
            Dim node As New DirectoryNode
            node.Name = name
            node.SchemaClassName = schemaClassName
            Return New DirectoryEntry(parent.Path & "/" & name, node)
        End Function

        Public Function Find(ByVal name As String, Optional ByVal schemaClassName As String = Nothing) As DirectoryEntry
            Dim node As DirectoryNode = Nothing
            If Not DirectoryEntry.Store.TryGetValue(parent.Path & "/" & name, node) OrElse
               (schemaClassName IsNot Nothing AndAlso Not String.Equals(node.SchemaClassName, schemaClassName, StringComparison.OrdinalIgnoreCase)) Then
                Err.Raise(If(String.Equals(schemaClassName, "group", StringComparison.OrdinalIgnoreCase), DirectoryEntry.ErrGroupNotFound, DirectoryEntry.ErrUserNotFound))
            End If
            Return New DirectoryEntry(parent.Path & "/" & name)
        End Function

        ''' <summary>Removes the entry, and its Path from every group's members.</summary>
        Public Sub Remove(ByVal entry As DirectoryEntry)
            DirectoryEntry.Store.Remove(entry.Path)
            For Each node As DirectoryNode In DirectoryEntry.Store.Values
                node.Members.RemoveAll(Function(member) String.Equals(member, entry.Path, StringComparison.OrdinalIgnoreCase))
            Next
        End Sub
    End Class

    Public Class SearchResult
        Private ReadOnly entry As DirectoryEntry

        Friend Sub New(ByVal foundEntry As DirectoryEntry)
            entry = foundEntry
        End Sub

        Public Function GetDirectoryEntry() As DirectoryEntry
            Return entry
        End Function
    End Class

    Public Class SearchResultCollection
        Inherits ReadOnlyCollection(Of SearchResult)

        Friend Sub New(ByVal results As IList(Of SearchResult))
            MyBase.New(results)
        End Sub
    End Class

    ''' <summary>
    ''' Searches the entries below its root for (SAMAccountName=name), with the filter escapes
    ''' undone, or (&amp;(objectClass=user)) and (&amp;(objectClass=group)). A root bound with a
    ''' user name and password searches as that user, and fails as a logon failure when they do not match.
    ''' </summary>
    Public Class DirectorySearcher
        Private ReadOnly root As DirectoryEntry
        Public Property Filter As String
        Public Property SearchScope As SearchScope = SearchScope.Subtree

        Public Sub New(ByVal searchRoot As DirectoryEntry)
            root = searchRoot
        End Sub

        Public Function FindOne() As SearchResult
            Return FindAll().FirstOrDefault()
        End Function

        Public Function FindAll() As SearchResultCollection
            Dim user As DirectoryNode = Nothing
            If root.BindUser IsNot Nothing AndAlso
               Not (DirectoryEntry.Store.TryGetValue(root.Path & "/" & root.BindUser, user) AndAlso user.SchemaClassName = "user" AndAlso user.Password = root.BindPassword) Then
                Err.Raise(DirectoryEntry.ErrLogonFailure)
            End If
            Dim byName As Match = Regex.Match(Filter, "^\(SAMAccountName=(.*)\)$", RegexOptions.IgnoreCase)
            Dim byClass As Match = Regex.Match(Filter, "^\(&\(objectClass=(\w+)\)\)$", RegexOptions.IgnoreCase)
            Dim results As New List(Of SearchResult)
            For Each pair As KeyValuePair(Of String, DirectoryNode) In DirectoryEntry.Store
                If Not pair.Key.StartsWith(root.Path & "/", StringComparison.OrdinalIgnoreCase) Then Continue For
                If (byName.Success AndAlso String.Equals(pair.Value.Name, Regex.Replace(byName.Groups(1).Value, "\\([0-9a-fA-F]{2})", Function(m) ChrW(Convert.ToInt32(m.Groups(1).Value, 16))), StringComparison.OrdinalIgnoreCase)) OrElse
                   (byClass.Success AndAlso String.Equals(pair.Value.SchemaClassName, byClass.Groups(1).Value, StringComparison.OrdinalIgnoreCase)) Then
                    results.Add(New SearchResult(New DirectoryEntry(pair.Key)))
                End If
            Next
            Return New SearchResultCollection(results)
        End Function
    End Class

End Namespace
