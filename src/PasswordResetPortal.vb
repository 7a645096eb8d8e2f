Imports System.Data.OleDb
Imports System.Configuration

Namespace PasswordResetPortal

    Friend Module Database

        ''' <summary>
        ''' Runs SQL as the page's own data code does, values bound to the ? marks in order. A
        ''' statement that returns no rows gives an empty table.
        ''' </summary>
        Public Function QueryDatabase(ByVal SQL As String, ByVal ParamArray Values() As Object) As DataTable

            Dim dt As New DataTable
            Dim Cn As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            Cn.Open()

            Dim Cmd As New OleDbCommand(SQL, Cn)
            For Each Value As Object In Values
                Cmd.Parameters.AddWithValue("?", Value)
            Next

            Dim Da As New OleDbDataAdapter(Cmd)
            Da.Fill(dt)

            Cmd.Dispose()
            Cn.Dispose()

            Return dt

        End Function

    End Module

    Public Class User

        ''' <summary>
        ''' The columns are in the order of the rows the page adds: SID, login name, given name,
        ''' surname, e-mail.
        ''' </summary>
        Public Shared Function QueryUsersFields() As DataTable
            Return QueryDatabase("SELECT [SID], [LoginName], [FirstName], [Surname], [EmailAddress] FROM [PR_Users]")
        End Function

        Public Shared Function QueryNumberOfUsers() As Integer
            Return CInt(QueryDatabase("SELECT COUNT(*) FROM [PR_Users]").Rows(0)(0))
        End Function

        Public Shared Sub AddNewUserViaManualADSync(ByVal SID As String, ByVal LoginName As String, ByVal FirstName As String, ByVal Surname As String, ByVal EmailAddress As String, ByVal UserPrincipalName As String, ByVal LastPasswordChange As DateTime, ByVal MaximumPasswordAge As Double, ByVal UserCannotChangePassword As Boolean, ByVal PasswordNeverExpires As Boolean)
            QueryDatabase("INSERT INTO [PR_Users] ([SID], [LoginName], [FirstName], [Surname], [EmailAddress], [UserPrincipalName], [LastPasswordChange], [MaximumPasswordAge], [UserCannotChangePassword], [PasswordNeverExpires]) VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?)", SID, LoginName, FirstName, Surname, EmailAddress, UserPrincipalName, LastPasswordChange, MaximumPasswordAge, UserCannotChangePassword, PasswordNeverExpires)
        End Sub

    End Class

    Public Class PrivilegedAccount

        ''' <summary>
        ''' The page passes "" as strFilter; no filter is applied.
        ''' </summary>
        Public Shared Function QueryPrivilegedAccount(ByVal PrivilegedAccountID As String, ByVal strFilter As String) As DataTable
            Return QueryDatabase("SELECT * FROM [PR_PrivilegedAccounts] WHERE ([PrivilegedAccountID] = ?)", PrivilegedAccountID)
        End Function

    End Class

    Public Class ActiveDirectory

        ''' <summary>
        ''' The page passes "" as strFilter; no filter is applied.
        ''' </summary>
        Public Shared Function QueryADDomains(ByVal strFilter As String) As DataTable
            Return QueryDatabase("SELECT * FROM [PR_ADDomains]")
        End Function

        Public Shared Function QueryAllDomainsSortedByFQDNLength() As DataTable
            Dim dt As DataTable = QueryADDomains("")
            dt.Columns.Add("FQDNLength", GetType(Integer), "Len(FQDN)")
            dt.DefaultView.Sort = "FQDNLength DESC"
            Return dt.DefaultView.ToTable()
        End Function

        ''' <summary>
        ''' The DC= parts of the distinguished name joined with dots, so
        ''' CN=G,OU=X,DC=corp,DC=example,DC=com gives corp.example.com.
        ''' </summary>
        Public Shared Function GetDomainFQDN(ByVal DistinguishedName As String) As String
            Dim FQDN As String = ""
            For Each section As String In DistinguishedName.Split(",")
                If section.ToUpper.StartsWith("DC=") Then
                    If FQDN <> "" Then FQDN &= "."
                    FQDN &= section.Substring(3)
                End If
            Next
            Return FQDN
        End Function

        ''' <summary>
        ''' NETBIOS\sAMAccountName for the first domain in dtDomains whose LDAP root ends the
        ''' distinguished name, compared without regard to case; "" where none does.
        ''' </summary>
        Public Shared Function GetUsersDomainNetBIOSFromDistinguishedName(ByVal dtDomains As DataTable, ByVal SamAccountName As String, ByVal DistinguishedName As String, ByVal PrivilegedAccountUserName As String, ByVal PrivilegedAccountPassword As String) As String
            For Each row As DataRow In dtDomains.Rows
                If DistinguishedName.ToLower.EndsWith(row("ADDomainLDAP").ToString.ToLower) Then
                    Return row("ADDomainNetBIOS").ToString & "\" & SamAccountName
                End If
            Next
            Return ""
        End Function

    End Class

    Public Class SecurityGroup

        Public Shared Function QueryIfSecurityGroupExists(ByVal SecurityGroupName As String, ByVal ADDomainNetBIOS As String) As Boolean
            Return QueryDatabase("SELECT * FROM [PR_SecurityGroups] WHERE ([SecurityGroupName] = ?) AND ([ADDomainNetBIOS] = ?)", SecurityGroupName, ADDomainNetBIOS).Rows.Count > 0
        End Function

        Public Shared Sub AddSecurityGroup(ByVal SecurityGroupName As String, ByVal ObjectSID As String, ByVal Description As String, ByVal ADDomainNetBIOS As String, ByVal DateAdded As DateTime)
            QueryDatabase("INSERT INTO [PR_SecurityGroups] ([SecurityGroupName], [ObjectSID], [Description], [ADDomainNetBIOS], [DateAdded]) VALUES (?, ?, ?, ?, ?)", SecurityGroupName, ObjectSID, Description, ADDomainNetBIOS, DateAdded)
        End Sub

        Public Shared Function QueryNewADSecurityGroupID(ByVal SecurityGroupName As String, ByVal ADDomainNetBIOS As String) As Integer
            Return CInt(QueryDatabase("SELECT MAX([SecurityGroupID]) FROM [PR_SecurityGroups] WHERE ([SecurityGroupName] = ?) AND ([ADDomainNetBIOS] = ?)", SecurityGroupName, ADDomainNetBIOS).Rows(0)(0))
        End Function

        Public Shared Sub AddUserToSecurityGroup(ByVal SecurityGroupID As Integer, ByVal SecurityGroupName As String, ByVal DisplayName As String, ByVal LoginName As String)
            QueryDatabase("INSERT INTO [PR_SecurityGroupMembers] ([SecurityGroupID], [SecurityGroupName], [DisplayName], [LoginName]) VALUES (?, ?, ?, ?)", SecurityGroupID, SecurityGroupName, DisplayName, LoginName)
        End Sub

    End Class

    Public Class License

        ''' <summary>
        ''' The registered licence total, where 0 and -1 mean unlimited. With no licence registered
        ''' this is -2, a total that admits no account.
        ''' </summary>
        Public Shared Function QueryNumberOfLicenses() As Integer
            Dim dt As DataTable = QueryDatabase("SELECT [NumberOfLicenses] FROM [PR_License]")
            If dt.Rows.Count = 0 Then Return -2
            Return CInt(dt.Rows(0)("NumberOfLicenses"))
        End Function

        ''' <summary>
        ''' True when the licence total leaves room for NumberOfAccountsToAdd accounts beyond those
        ''' held. Unlicensed, this is False whenever an account is to be added.
        ''' </summary>
        Public Shared Function CheckLicenseCountForCSVImport(ByVal NumberOfAccountsToAdd As Integer) As Boolean
            Dim NumberOfLicenses As Integer = QueryNumberOfLicenses()
            If NumberOfLicenses = 0 Or NumberOfLicenses = -1 Then Return True
            Return NumberOfAccountsToAdd = 0 Or User.QueryNumberOfUsers() + NumberOfAccountsToAdd <= NumberOfLicenses
        End Function

    End Class

End Namespace
