' Stand-in for System.DirectoryServices.AccountManagement, over the System.DirectoryServices
' stand-in, with only the members that the page uses. UserCannotChangePassword reads the
' userAccountControl bit 0x40: a simplification of the access list that Windows reads.
Imports System.DirectoryServices
Imports System.Security.Principal

Namespace System.DirectoryServices.AccountManagement

    Public Enum ContextType
        Domain = 1
    End Enum

    Public Enum ContextOptions
        Negotiate = 1
        SecureSocketLayer = 4
    End Enum

    Public Enum IdentityType
        DistinguishedName = 3
    End Enum

    Public Class PrincipalContext
        Implements IDisposable

        Private ReadOnly Server As String
        Private ReadOnly UserName As String
        Private ReadOnly Password As String

        ''' <summary>
        ''' name is host:port; the container and options are not used.
        ''' </summary>
        Public Sub New(ByVal contextType As ContextType, ByVal name As String, ByVal container As String, ByVal options As ContextOptions, ByVal userName As String, ByVal password As String)
            Server = name
            Me.UserName = userName
            Me.Password = password
        End Sub

        Friend Function Entry(ByVal dn As String) As DirectoryEntry
            If dn <> "" Then dn = "/" & dn
            Return New DirectoryEntry("LDAP://" & Server & dn, UserName, Password)
        End Function

        Friend Function FindOne(ByVal dn As String, ByVal scope As SearchScope, ByVal filter As String) As SearchResult
            Dim searcher As New DirectorySearcher(Entry(dn))
            searcher.SearchScope = scope
            searcher.Filter = filter
            Dim found As SearchResultCollection = searcher.FindAll()
            If found.Count = 0 Then Return Nothing
            Return found(0)
        End Function

        ''' <summary>
        ''' Does nothing here, whereas the library's context releases its directory connections when
        ''' disposed.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    Public Class Principal
        Implements IDisposable

        Protected ReadOnly Properties As ResultPropertyCollection

        Public ReadOnly Property Context As PrincipalContext

        Friend Sub New(ByVal context As PrincipalContext, ByVal result As SearchResult)
            Me.Context = context
            Properties = result.Properties
        End Sub

        Protected Function Text(ByVal name As String) As String
            If Properties(name).Count = 0 Then Return Nothing
            Return Properties(name)(0).ToString
        End Function

        Public ReadOnly Property Name As String
            Get
                Return Text("name")
            End Get
        End Property

        Public ReadOnly Property DistinguishedName As String
            Get
                Return Text("distinguishedName")
            End Get
        End Property

        Public ReadOnly Property SamAccountName As String
            Get
                Return Text("sAMAccountName")
            End Get
        End Property

        Public ReadOnly Property Sid As SecurityIdentifier
            Get
                Return New SecurityIdentifier(DirectCast(Properties("objectSid")(0), Byte()), 0)
            End Get
        End Property

        ''' <summary>
        ''' The most specific objectClass, the last one listed: "group", "user" or "computer".
        ''' </summary>
        Public ReadOnly Property StructuralObjectClass As String
            Get
                Return Properties("objectClass")(Properties("objectClass").Count - 1).ToString
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    Public Class GroupPrincipal
        Inherits Principal

        Friend Sub New(ByVal context As PrincipalContext, ByVal result As SearchResult)
            MyBase.New(context, result)
        End Sub

        ''' <summary>
        ''' Matches only the objectSid attribute across the whole domain, whereas the library's
        ''' overload without an identity type also accepts a name, a distinguished name, a user
        ''' principal name or a GUID.
        ''' </summary>
        Public Shared Function FindByIdentity(ByVal context As PrincipalContext, ByVal identityValue As String) As GroupPrincipal
            Dim found As SearchResult = context.FindOne("", SearchScope.Subtree, "(&(objectClass=group)(objectSid=" & identityValue & "))")
            If found Is Nothing Then Return Nothing
            Return New GroupPrincipal(context, found)
        End Function

        ''' <summary>
        ''' The direct members, each read from the directory.
        ''' </summary>
        Public Function GetMembers() As List(Of Principal)
            Dim members As New List(Of Principal)
            For Each dn As String In Properties("member")
                ' Each member is a plain Principal here, whereas the library gives a
                ' UserPrincipal, GroupPrincipal or ComputerPrincipal according to the member's
                ' class.
                members.Add(New Principal(Context, Context.FindOne(dn, SearchScope.Base, "(objectClass=*)")))
            Next
            Return members
        End Function

    End Class

    Public Class UserPrincipal
        Inherits Principal

        Friend Sub New(ByVal context As PrincipalContext, ByVal result As SearchResult)
            MyBase.New(context, result)
        End Sub

        ''' <summary>
        ''' Finds user accounts only: a computer or a group gives Nothing.
        ''' </summary>
        Public Shared Function FindByIdentity(ByVal context As PrincipalContext, ByVal identityType As IdentityType, ByVal identityValue As String) As UserPrincipal
            ' identityType is ignored: the value is always treated as a distinguished name and
            ' read with a base search, whereas the library looks the value up by the type it is
            ' given.
            Dim found As SearchResult = context.FindOne(identityValue, SearchScope.Base, "(&(objectClass=user)(!(objectClass=computer)))")
            If found Is Nothing Then Return Nothing
            Return New UserPrincipal(context, found)
        End Function

        Public ReadOnly Property DisplayName As String
            Get
                Return Text("displayName")
            End Get
        End Property

        Public ReadOnly Property GivenName As String
            Get
                Return Text("givenName")
            End Get
        End Property

        Public ReadOnly Property Surname As String
            Get
                Return Text("sn")
            End Get
        End Property

        Public ReadOnly Property EmailAddress As String
            Get
                Return Text("mail")
            End Get
        End Property

        Public ReadOnly Property UserPrincipalName As String
            Get
                Return Text("userPrincipalName")
            End Get
        End Property

        Public ReadOnly Property PasswordNeverExpires As Boolean
            Get
                Return (CInt(Text("userAccountControl")) And &H10000) <> 0
            End Get
        End Property

        Public ReadOnly Property UserCannotChangePassword As Boolean
            Get
                Return (CInt(Text("userAccountControl")) And &H40) <> 0
            End Get
        End Property

        ''' <summary>
        ''' From pwdLastSet, in UTC; Nothing where the password was never set.
        ''' </summary>
        Public ReadOnly Property LastPasswordSet As Nullable(Of DateTime)
            Get
                Dim fileTime As Long = Properties("pwdLastSet")(0)
                If fileTime = 0 Then Return Nothing
                Return DateTime.FromFileTimeUtc(fileTime)
            End Get
        End Property

        Public Function GetUnderlyingObject() As Object
            Return Context.Entry(DistinguishedName)
        End Function

    End Class

End Namespace
