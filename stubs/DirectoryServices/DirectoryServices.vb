' Stand-in for System.DirectoryServices (ADSI), built on Mono's Novell.Directory.Ldap, with only the
' members that the page and the AccountManagement stand-in use. Port 636 means LDAPS. Values are
' typed by the attribute's syntax in the directory's schema: a Large Integer comes back as a
' LargeInteger through DirectoryEntry and as Long through a search, an octet string or SID as
' Byte(), anything else as String. PageSize is kept but not sent: the server's own page size
' bounds a search.
Imports Novell.Directory.Ldap

Namespace System.DirectoryServices

    Public Enum AuthenticationTypes
        Encryption = 2
    End Enum

    Public Enum SearchScope
        Base = 0
        OneLevel = 1
        Subtree = 2
    End Enum

    ''' <summary>
    ''' The value of a Large Integer read through DirectoryEntry, in two 32-bit halves as ADSI gives it.
    ''' </summary>
    Public Class LargeInteger
        Public ReadOnly Property HighPart As Integer
        Public ReadOnly Property LowPart As Integer

        Friend Sub New(ByVal value As Long)
            HighPart = CInt(value >> 32)
            LowPart = CInt((value << 32) >> 32)
        End Sub
    End Class

    Public Class PropertyValueCollection
        Inherits List(Of Object)

        Public ReadOnly Property Value As Object
            Get
                If Count = 0 Then Return Nothing
                If Count = 1 Then Return Me(0)
                Return ToArray()
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Serves both DirectoryEntry.Properties and SearchResult.Properties. Names are listed in lower
    ''' case and looked up without regard to case; a name that is absent gives an empty collection.
    ''' </summary>
    Public Class ResultPropertyCollection
        Inherits Dictionary(Of String, PropertyValueCollection)

        Private Shared ReadOnly Syntaxes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Sub New()
            MyBase.New(StringComparer.OrdinalIgnoreCase)
        End Sub

        Friend Sub New(ByVal connection As LdapConnection, ByVal entry As LdapEntry, ByVal forEntry As Boolean)
            Me.New()
            For Each attribute As LdapAttribute In entry.getAttributeSet()
                Dim values As New PropertyValueCollection
                Select Case Syntax(connection, attribute.Name)
                    Case "2.5.5.16"
                        For Each text As String In attribute.StringValueArray
                            If forEntry Then values.Add(New LargeInteger(CLng(text))) Else values.Add(CLng(text))
                        Next
                    Case "2.5.5.10", "2.5.5.17"
                        For Each raw As SByte() In attribute.ByteValueArray
                            Dim bytes(raw.Length - 1) As Byte
                            Buffer.BlockCopy(raw, 0, bytes, 0, raw.Length)
                            values.Add(bytes)
                        Next
                    Case Else
                        values.AddRange(attribute.StringValueArray)
                End Select
                Add(attribute.Name.ToLower, values)
            Next
        End Sub

        Default Public Overloads ReadOnly Property Item(ByVal name As String) As PropertyValueCollection
            Get
                If ContainsKey(name) Then Return MyBase.Item(name)
                Return New PropertyValueCollection
            End Get
        End Property

        Public ReadOnly Property PropertyNames As ICollection(Of String)
            Get
                Return Keys
            End Get
        End Property

        Public Function Contains(ByVal name As String) As Boolean
            Return ContainsKey(name)
        End Function

        ' The attributeSyntax of the schema object whose lDAPDisplayName is the name, read once.
        Private Shared Function Syntax(ByVal connection As LdapConnection, ByVal name As String) As String
            SyncLock Syntaxes
                If Not Syntaxes.ContainsKey(name) Then
                    Dim schema As String = connection.Read("", New String() {"schemaNamingContext"}).getAttribute("schemaNamingContext").StringValue
                    Dim found As LdapSearchResults = connection.Search(schema, LdapConnection.SCOPE_ONE, "(lDAPDisplayName=" & name & ")", New String() {"attributeSyntax"}, False)
                    Syntaxes(name) = ""
                    While found.hasMore()
                        Syntaxes(name) = found.next().getAttribute("attributeSyntax").StringValue
                    End While
                End If
                Return Syntaxes(name)
            End SyncLock
        End Function

    End Class

    Public Class DirectoryEntry
        Implements IDisposable

        Friend Host As String = ""
        Friend Port As Integer = 389
        Friend DN As String = ""
        Friend UserName As String
        Friend Password As String
        Private Loaded As ResultPropertyCollection

        ''' <summary>
        ''' LDAP://host:port binds to the domain root, LDAP://host:port/DN to that object.
        ''' </summary>
        Public Sub New(ByVal path As String, ByVal username As String, ByVal password As String)
            Dim server As String = path.Substring("LDAP://".Length)
            If server.Contains("/") Then
                DN = server.Substring(server.IndexOf("/") + 1)
                server = server.Substring(0, server.IndexOf("/"))
            End If
            Host = server.Split(":"c)(0)
            If server.Contains(":") Then Port = CInt(server.Split(":"c)(1))
            Me.UserName = username
            Me.Password = password
        End Sub

        Public Sub New(ByVal path As String, ByVal username As String, ByVal password As String, ByVal authenticationType As AuthenticationTypes)
            Me.New(path, username, password)
        End Sub

        Friend Sub New(ByVal source As DirectoryEntry, ByVal objectDN As String)
            Host = source.Host
            Port = source.Port
            DN = objectDN
            UserName = source.UserName
            Password = source.Password
        End Sub

        Friend Shared ReadOnly Connections As New Dictionary(Of String, LdapConnection)

        ''' <summary>
        ''' One connection a server, kept open: Novell's reader thread throws, and so ends the process,
        ''' when an LDAPS connection is disconnected under it. Each use binds it anew with this entry's
        ''' credentials, under a lock on Connections that the caller holds. A failed bind throws.
        ''' </summary>
        Friend Function Connect() As LdapConnection
            Dim connection As LdapConnection = Nothing
            If Not Connections.TryGetValue(Host & ":" & Port, connection) OrElse Not connection.Connected Then
                connection = New LdapConnection
                connection.SecureSocketLayer = (Port = 636)
                connection.Connect(Host, Port)
                Connections(Host & ":" & Port) = connection
            End If
            connection.Bind(UserName, Password)
            If DN = "" Then DN = connection.Read("", New String() {"defaultNamingContext"}).getAttribute("defaultNamingContext").StringValue
            Return connection
        End Function

        Public ReadOnly Property Properties As ResultPropertyCollection
            Get
                SyncLock Connections
                    If Loaded Is Nothing Then
                        Dim connection As LdapConnection = Connect()
                        Loaded = New ResultPropertyCollection(connection, connection.Read(DN), True)
                    End If
                End SyncLock
                Return Loaded
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    Public Class SearchResult
        Private ReadOnly Source As DirectoryEntry
        Private ReadOnly DN As String

        Public ReadOnly Property Properties As ResultPropertyCollection

        Friend Sub New(ByVal source As DirectoryEntry, ByVal connection As LdapConnection, ByVal entry As LdapEntry)
            Me.Source = source
            DN = entry.DN
            Properties = New ResultPropertyCollection(connection, entry, False)
        End Sub

        Public Function GetDirectoryEntry() As DirectoryEntry
            Return New DirectoryEntry(Source, DN)
        End Function
    End Class

    Public Class SearchResultCollection
        Inherits List(Of SearchResult)
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    Public Class DirectorySearcher
        Implements IDisposable

        Private ReadOnly SearchRoot As DirectoryEntry

        Public Property PageSize As Integer
        Public Property SearchScope As SearchScope = SearchScope.Subtree
        Public Property Filter As String = "(objectClass=*)"
        Public ReadOnly Property PropertiesToLoad As New Specialized.StringCollection

        Public Sub New(ByVal searchRoot As DirectoryEntry)
            Me.SearchRoot = searchRoot
        End Sub

        ''' <summary>
        ''' With no properties named, all of an entry's stored attributes come back; a constructed one
        ''' only when named. Search references are skipped.
        ''' </summary>
        Public Function FindAll() As SearchResultCollection
            Dim results As New SearchResultCollection
            SyncLock DirectoryEntry.Connections
                Dim connection As LdapConnection = SearchRoot.Connect()
                Dim attributes() As String = Nothing
                If PropertiesToLoad.Count > 0 Then
                    ReDim attributes(PropertiesToLoad.Count - 1)
                    PropertiesToLoad.CopyTo(attributes, 0)
                End If
                Dim found As LdapSearchResults = connection.Search(SearchRoot.DN, SearchScope, Filter, attributes, False)
                While found.hasMore()
                    Try
                        results.Add(New SearchResult(SearchRoot, connection, found.next()))
                    Catch ex As LdapReferralException
                    End Try
                End While
            End SyncLock
            Return results
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace
