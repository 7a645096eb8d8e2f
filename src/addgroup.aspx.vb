Imports PasswordResetPortal
Imports Telerik.Web.UI
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Configuration
Imports System.DirectoryServices
Imports System.Reflection
Imports System.DirectoryServices.AccountManagement
Imports System.Security.Principal

Partial Class admin_passwordresetportal_securitygroups_addgroup
    Inherits System.Web.UI.Page

    Dim userAccounts As New DataTable

    Public SecurityGroupProcessed As New DataTable ' Using a datatable to account for massive nested security groups, and within each security group having the same user
    Public SecurityGroupLicenseCountDataTable As New DataTable ' Used to count security groups to adjust license count

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not Page.IsPostBack Then

            Passwordstate.Common.QuerySessionStatus(Page.Request.Url.AbsolutePath)

            litHead.Text = System.Environment.NewLine & Passwordstate.Common.ReturnCSSStyling()

            If Passwordstate.SecurityAdmin.QueryIfSecurityAdminRole("PR Security Groups") = False Then
                Response.Redirect("/error/nonsecurityadmin.aspx", True)
            End If

            ' set this here as we need to pre-populate the datasource with the same column, so when we try and add a new object it doesn't run into issues adding a duplicate column
            SecurityGroupProcessed.Columns.Add("ObjectSID")
            SecurityGroupLicenseCountDataTable.Columns.Add("ObjectSID")

            ' Session.Timeout is in minutes. CancelButton_Click and SaveSecurityGroup set it back
            ' to the InactivityTimeout session value.
            Context.Session.Timeout = 60 ' been running into some timeout errors with PowerShell and this page, so making double long as a preventative measure

            QueryADDomains()

            ' userAccounts is also rebuilt on every request, and QueryIfUserExists relies on it
            ' being loaded before any save.
            userAccounts = PasswordResetPortal.User.QueryUsersFields()

        Else

            userAccounts = PasswordResetPortal.User.QueryUsersFields()

            ' Added SecurityGroupProcessed Datatable because large dynamic security groups are resource intensive. So when we process the same security group, we query of duplicate user accounts, because security groups can (and do) have nested groups.
            ' This solves for a scenario where, a user is a member of the same two nested security groups which is causing several issues including; dramatic increase in time taken to add a user (because the initial add takes the longest time),
            ' incorrect user count in groups when you don't know this user exists on two nested security groups, deleting a security group can result in users being deleted who are still members of other groups through their different nested security groups etc etc
            SecurityGroupProcessed.Columns.Add("ObjectSID")
            SecurityGroupLicenseCountDataTable.Columns.Add("ObjectSID")

        End If

    End Sub

    Public Sub QueryPrivilegedAccountCredentials(ByVal PrivilegedAccountID As String)

        Dim dt As New DataTable
        dt = PasswordResetPortal.PrivilegedAccount.QueryPrivilegedAccount(PrivilegedAccountID, "")

        ' With several rows the last one wins. With none, the session keeps whatever credentials
        ' it already held.
        For Each row As DataRow In dt.Rows

            Session("PrivilegedAccountUserName") = row("UserName").ToString
            Session("PrivilegedAccountPassword") = row("Password").ToString

        Next
        dt.Dispose()

    End Sub

    Public Sub QueryADDomains()

        Dim intNumber As Integer = 0
        Dim dt As New DataTable

        dt = PasswordResetPortal.ActiveDirectory.QueryADDomains("")

        If dt.Rows.Count = 0 Then
            Context.Session("FunctionCall") = "Page = " & Page.Request.Url.AbsolutePath & ", Method = " & MethodInfo.GetCurrentMethod().Name
            ' Redirect with False does not end the request, so the code below still runs. With no
            ' rows the loop is skipped.
            Response.Redirect("/error/recordnotfound.aspx", False)
        Else
            For Each row As DataRow In dt.Rows

                Dim itemFQDN As New Telerik.Web.UI.RadComboBoxItem

                itemFQDN.Text = row("FQDN")
                itemFQDN.Value = row("ADDomainNetBIOS")

                itemFQDN.Attributes.Add("PrivilegedAccountID", row("PrivilegedAccountID"))
                itemFQDN.Attributes.Add("ADDomainLDAP", row("ADDomainLDAP"))
                itemFQDN.Attributes.Add("DomainControllerFQDN", row("DomainControllerFQDN").ToString)

                ADDomainComboBox.Items.Insert(intNumber, itemFQDN)

                ' This loads the first domain's credentials into session, matching the item shown
                ' before any change of selection. ADDomainComboBox_SelectedIndexChanged replaces
                ' them.
                If intNumber = 0 Then
                    QueryPrivilegedAccountCredentials(row("PrivilegedAccountID"))
                End If

                intNumber += 1

            Next
        End If

        dt.Dispose()

    End Sub

    ''' <summary>
    ''' This does nothing when the name box is empty. Results are appended, so SearchButton_Click
    ''' clears the list first.
    ''' </summary>
    Public Sub QueryADGroup()

        If SecurityGroupName.Text <> "" Then

            Try

                Dim IsSecurityGroupFound As Boolean = False ' added this for troubleshooting purposes, may want to leave in for future troubleshooting?
                Dim DomainControllerFQDN As String = ""

                If ADDomainComboBox.SelectedItem.Attributes("DomainControllerFQDN").ToString = "" Then
                    DomainControllerFQDN = ADDomainComboBox.SelectedItem.Text
                Else
                    DomainControllerFQDN = ADDomainComboBox.SelectedItem.Attributes("DomainControllerFQDN").ToString
                End If

                ' Port 636 with Encryption makes this an LDAPS bind using the privileged account
                ' held in session, which QueryADDomains or a domain change must have set.
                Dim deRoot As New DirectoryEntry("LDAP://" & DomainControllerFQDN & ":636", Session("PrivilegedAccountUserName").ToString, Session("PrivilegedAccountPassword").ToString, AuthenticationTypes.Encryption)
                Dim ds As New DirectorySearcher(deRoot)
                ' A non-zero PageSize turns on paged searching, so results beyond the server's
                ' per-query size limit still come back.
                ds.PageSize = 1000
                ds.SearchScope = SearchScope.Subtree

                Dim strSecurityGroupLowerCase As String = LCase(SecurityGroupName.Text)
                ' An entry of "fin" becomes (&(objectClass=group)(cn=*fin*)). A "*" typed by the
                ' user stays a wildcard.
                ds.Filter = "(&(objectClass=group)(cn=*" & EscapeLdapFilterValue(strSecurityGroupLowerCase) & "*))"

                Dim sr As SearchResult
                Dim Results As SearchResultCollection = ds.FindAll

                For Each sr In Results

                    IsSecurityGroupFound = True ' added this for troubleshooting purposes, may want to leave in for future troubleshooting?

                    ' Added the below sections as we are already on this page, and it's fairly quick to do
                    Dim sid As New SecurityIdentifier(DirectCast(sr.Properties("objectSID")(0), Byte()), 0)
                    Dim ObjectSID As String = sid.ToString()

                    Dim li As New Telerik.Web.UI.RadListBoxItem(sr.GetDirectoryEntry.Properties("name").Value.ToString, ObjectSID)

                    ' Description is always set, even when empty, so SaveSecurityGroup can read it
                    ' with ToString.
                    If sr.GetDirectoryEntry.Properties.Contains("description") Then
                        li.Attributes.Add("Description", sr.GetDirectoryEntry.Properties("description").Value.ToString)
                    Else
                        li.Attributes.Add("Description", "")
                    End If

                    li.ImageUrl = "~/images/securitygroups_12x12.png"
                    SecurityGroupListBox.Items.Add(li)

                Next

                Results.Dispose()
                ds.Dispose()
                deRoot.Dispose()

                If IsSecurityGroupFound = False Then
                    StatusLabel.Text = "Status: Security Group not found"
                Else
                    StatusLabel.Text = "Status: Records found"
                End If

            Catch ex As System.Exception
                ' Any search failure, including bad credentials or an unreachable server,
                ' redirects to the AD error page with the domain names.
                HttpContext.Current.Response.Redirect("/error/aderror.aspx?FQDN=" & HttpContext.Current.Server.UrlEncode(ADDomainComboBox.SelectedItem.Text) & "&netbiosname=" & HttpContext.Current.Server.UrlEncode(ADDomainComboBox.SelectedValue))
            End Try

        End If

    End Sub

    Private Shared Function EscapeLdapFilterValue(ByVal value As String) As String

        ' Escapes filter syntax characters so the text is matched as part of the name; "*" stays a wildcard
        Dim sb As New System.Text.StringBuilder()
        For Each c As Char In value
            Select Case c
                Case "\"c
                    ' Each escape is a backslash followed by the character's two-digit hex code,
                    ' so a(b) becomes a\28b\29.
                    sb.Append("\5c")
                Case "("c
                    sb.Append("\28")
                Case ")"c
                    sb.Append("\29")
                Case ChrW(0)
                    sb.Append("\00")
                Case Else
                    sb.Append(c)
            End Select
        Next
        Return sb.ToString()

    End Function

    Protected Sub SearchButton_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles SearchButton.Click

        SecurityGroupListBox.Items.Clear()

        ' A lone "*" would match every group, so it is refused.
        If (SecurityGroupName.Text <> "*") Then
            QueryADGroup()
        Else
            StatusLabel.Text = "Status: Security Group not found."
        End If
    End Sub

    Protected Sub CancelButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CancelButton.Click

        HttpContext.Current.Session.Timeout() = HttpContext.Current.Session("InactivityTimeout")
        Response.Redirect("default.aspx")

    End Sub

    ''' <summary>
    ''' Session("TotalNumberOfAccountsToAdd") must already hold a number; SaveSecurityGroup sets it
    ''' to 0 before calling this.
    ''' </summary>
    Public Sub CountNumberOfRequiredLicenses(ByVal strSecurityGroup As String, ByVal DomainName As String, ByVal FQDN As String, ByVal ObjectSID As String)

        ' here we are just looping through the members of the selected security group recursively, and to any single user accounts that don't exist we add 1 to the TotalNumberOfAccountsToAdd variable in session state
        Dim principalContext As New PrincipalContext(ContextType.Domain, FQDN & ":636", Nothing, ContextOptions.SecureSocketLayer Or ContextOptions.Negotiate, Session("PrivilegedAccountUserName").ToString, Session("PrivilegedAccountPassword").ToString)
        Dim myGroup As GroupPrincipal = GroupPrincipal.FindByIdentity(principalContext, ObjectSID)

        If myGroup IsNot Nothing Then

            For Each User As Principal In myGroup.GetMembers

                ' Anything that is not a group is tried as a user, and members that do not resolve
                ' as a user are skipped.
                If User.StructuralObjectClass <> "group" Then

                    Dim SingleUser As UserPrincipal = UserPrincipal.FindByIdentity(User.Context, IdentityType.DistinguishedName, User.DistinguishedName)

                    If SingleUser IsNot Nothing Then

                        Dim ObjectSIDDetailsPage As String = SingleUser.Sid.Value

                        ' Only accounts the portal does not hold yet add to the count.
                        If QueryIfUserExists(ObjectSIDDetailsPage) = False Then

                            Session("TotalNumberOfAccountsToAdd") += 1

                        End If

                        SingleUser.Dispose()

                    End If
                Else

                    ' This records the group being walked before recursing, so the check below
                    ' stops a nested loop that leads back to it.
                    SecurityGroupLicenseCountDataTable.Rows.Add(New Object() {ObjectSID})

                    ' This section finds the root of the domain to build our connection string out for us. So for example DC=mydomain,DC=com,DC=au
                    Dim ldapNames() As String = User.DistinguishedName.Split(",")
                    Dim ldapDomain As String = ""
                    For Each section As String In ldapNames
                        Dim x() As String = section.Split("=")
                        If x(0) = "DC" Then
                            ldapDomain &= "dc=" & x(1) & ","
                        End If
                    Next
                    ' This assumes the DN has at least one DC component. It drops the trailing
                    ' comma, so CN=G,OU=X,DC=mydomain,DC=com gives dc=mydomain,dc=com.
                    ldapDomain = Left(ldapDomain, ldapDomain.Length - 1)

                    Dim Cn As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                    Cn.Open()

                    Dim SQL As String = ""
                    Dim Cmd As OleDbCommand
                    Dim Dr As OleDbDataReader

                    SQL = "SELECT * FROM [PR_ADDomains] WHERE (ADDomainLDAP = ?)"

                    Cmd = New OleDbCommand(SQL, Cn)
                    Cmd.Parameters.AddWithValue("@ADDomainLDAP", ldapDomain)
                    Dr = Cmd.ExecuteReader()

                    If Dr.HasRows = True Then
                        Do While Dr.Read()
                            ' DomainName and FQDN are ByVal, so the new values hold for the rest
                            ' of this call and for the recursive call. With several matching rows
                            ' the last one wins.
                            DomainName = Dr("ADDomainNetBIOS").ToString
                            FQDN = Dr("FQDN").ToString
                        Loop
                    End If
                    Dr.Dispose()
                    Cmd.Dispose()
                    Cn.Dispose()

                    ' Check if this security group has already been added to the datatable $SecurityGroupLicenseCountDataTable - in the event a user is a member of two nested groups
                    If (Passwordstate.Common.QueryValueExistsInDataTable(SecurityGroupLicenseCountDataTable, "ObjectSID", User.Sid.Value) = False) Then

                        CountNumberOfRequiredLicenses(User.Name, DomainName, FQDN, User.Sid.Value)

                    End If

                End If

            Next

            myGroup.Dispose()

        End If

        principalContext.Dispose()

    End Sub

    ''' <summary>
    ''' This reads maxPwdAge from the domain root and returns it in whole days. An empty domain
    ''' controller name falls back to the FQDN.
    ''' </summary>
    Public Function ReturnDomainMaxPwdAgeInDays(ByVal FQDN As String, ByVal DomainControllerFQDN As String, ByVal PrivilegedAccountUserName As String, ByVal PrivilegedAccountPassword As String) As Integer

        Dim MaximumPasswordAge_ConvertToDays As Integer = 42

        Dim strDomainControllerFQDN As String = ""

        If DomainControllerFQDN = "" Then
            strDomainControllerFQDN = FQDN
        Else
            strDomainControllerFQDN = DomainControllerFQDN
        End If

        Dim de As New DirectoryEntry("LDAP://" & strDomainControllerFQDN & ":636", PrivilegedAccountUserName, PrivilegedAccountPassword)

        Dim largeInt As Object = de.Properties("maxPwdAge").Value
        ' maxPwdAge is a negative count of 100-nanosecond intervals split into two 32-bit halves,
        ' and 864000000000 is the number of intervals in a day. For example, -36288000000000 gives
        ' 42 days. CInt rounds any fraction.
        MaximumPasswordAge_ConvertToDays = CInt(((largeInt.HighPart) * (2 ^ 32) + largeInt.LowPart) / (-864000000000.0))

        de.Dispose()

        Return MaximumPasswordAge_ConvertToDays

    End Function

    ''' <summary>
    ''' This imports members of the group and its nested groups, adding unknown users within the
    ''' licence total and linking every resolved user to intSecurityGroupID. It reads
    ''' Session("SecurityGroupName") for the link, so the caller must set that first.
    ''' </summary>
    Public Sub QuerySecurityGroupMembership(ByVal intSecurityGroupID As Integer, ByVal strSecurityGroup As String, ByVal FQDN As String, ByVal DomainControllerFQDN As String, ByVal ObjectSID As String)

        ' Create a new DataTable.
        Dim MaxAgeTable As DataTable
        MaxAgeTable = New DataTable()

        ' Create two columns and add them.
        MaxAgeTable.Columns.Add("PSO")
        MaxAgeTable.Columns.Add("MaximumPasswordAge")

        Dim MaximumPasswordAge_ConvertToDays As Integer
        MaximumPasswordAge_ConvertToDays = ReturnDomainMaxPwdAgeInDays(FQDN, DomainControllerFQDN, Session("PrivilegedAccountUserName").ToString, Session("PrivilegedAccountPassword").ToString)

        Dim NumberOfLicenses As Integer = PasswordResetPortal.License.QueryNumberOfLicenses()
        Dim UserAccountCount As Integer = PasswordResetPortal.User.QueryNumberOfUsers()

        Dim dtDomains As New DataTable
        dtDomains = PasswordResetPortal.ActiveDirectory.QueryAllDomainsSortedByFQDNLength()

        Dim DomainControllerFQDNToUse As String = ""

        If DomainControllerFQDN = "" Then
            DomainControllerFQDNToUse = FQDN
        Else
            DomainControllerFQDNToUse = DomainControllerFQDN
        End If

        Dim principalContext As New PrincipalContext(ContextType.Domain, DomainControllerFQDNToUse & ":636", Nothing, ContextOptions.SecureSocketLayer Or ContextOptions.Negotiate, Session("PrivilegedAccountUserName").ToString, Session("PrivilegedAccountPassword").ToString)
        Dim myGroup As GroupPrincipal = GroupPrincipal.FindByIdentity(principalContext, ObjectSID) ' when accessing a trusted domain, ensure you use the Primary Group RID as a lookup, otherwise a SID won't work

        If myGroup IsNot Nothing Then

            For Each User As Principal In myGroup.GetMembers

                If User.StructuralObjectClass <> "group" Then

                    Dim SingleUser As UserPrincipal = UserPrincipal.FindByIdentity(User.Context, IdentityType.DistinguishedName, User.DistinguishedName) ' If the DN contains a "\" then the FindByIdentity function won't work with the group's context. To get around this, we use the member's own context, and UserIdentity is the user object

                    If SingleUser IsNot Nothing Then

                        Dim strUserDisplayName As String = ""
                        Dim strUserGivenName As String = ""
                        Dim strUserSurname As String = ""
                        Dim strUserEmailAddress As String = ""
                        Dim LoginName As String = ""
                        Dim ObjectSIDDetailsPage As String = ""
                        Dim UserPrincipalName As String = ""

                        If SingleUser.DisplayName IsNot Nothing Then strUserDisplayName = SingleUser.DisplayName
                        If SingleUser.GivenName IsNot Nothing Then strUserGivenName = SingleUser.GivenName
                        If SingleUser.Surname IsNot Nothing Then strUserSurname = SingleUser.Surname
                        If SingleUser.EmailAddress IsNot Nothing Then strUserEmailAddress = SingleUser.EmailAddress
                        If SingleUser.UserPrincipalName IsNot Nothing Then UserPrincipalName = SingleUser.UserPrincipalName

                        ObjectSIDDetailsPage = SingleUser.Sid.Value

                        LoginName = PasswordResetPortal.ActiveDirectory.GetUsersDomainNetBIOSFromDistinguishedName(dtDomains, SingleUser.SamAccountName, User.DistinguishedName, Session("PrivilegedAccountUserName").ToString, Session("PrivilegedAccountPassword").ToString)

                        ' This is the fallback when the DN matches no known domain. Only this path
                        ' lower-cases the login name.
                        If LoginName = "" Then
                            LoginName = LCase(GetUsersNetBIOSDomain(FQDN) & "\" & SingleUser.SamAccountName)
                        End If

                        If LoginName <> "" Then
                            ' Accounts the portal already holds use no licence; they are only
                            ' linked to this group.
                            If QueryIfUserExists(ObjectSIDDetailsPage) = True Then

                                ' This is to cover an active directory domain that may have duplicate groups in different domains that have the same SAMAccount name. So when you delete one, do not remove the user accounts from those groups.
                                PasswordResetPortal.SecurityGroup.AddUserToSecurityGroup(intSecurityGroupID, Session("SecurityGroupName"), strUserDisplayName, LoginName)

                            Else

                                UserAccountCount += 1

                                ' A licence total of 0 or -1 lets every new account in. Otherwise
                                ' the count is raised before the test, so the first account that
                                ' would go past the total, and every later one, is skipped and not
                                ' linked to the group.
                                If NumberOfLicenses = 0 Or NumberOfLicenses = -1 Or UserAccountCount <= NumberOfLicenses Then

                                    Dim DifferentPSO As Boolean = False
                                    Dim LastPasswordChange As New DateTime
                                    Dim MaxAge As Double = 0
                                    Dim PolicyName As String = ""
                                    Dim UserCannotChangePassword As Boolean = SingleUser.UserCannotChangePassword
                                    Dim PasswordNeverExpires As Boolean = SingleUser.PasswordNeverExpires

                                    ' A user whose password was never set keeps the default
                                    ' DateTime value.
                                    If SingleUser.LastPasswordSet IsNot Nothing Then
                                        If SingleUser.LastPasswordSet.ToString <> "" Then
                                            LastPasswordChange = SingleUser.LastPasswordSet
                                        End If
                                    End If

                                    Dim QueryUser As DirectoryEntry = TryCast(SingleUser.GetUnderlyingObject(), DirectoryEntry)
                                    ' The searcher is rooted at the user object, so the first
                                    ' result is that user.
                                    Dim Search As New DirectorySearcher(QueryUser)

                                    ' msDS-ResultantPSO is a constructed attribute and only comes
                                    ' back when it is requested by name.
                                    Search.PropertiesToLoad.Add("msDS-ResultantPSO")
                                    Dim srch As SearchResultCollection = Search.FindAll

                                    If srch IsNot Nothing AndAlso srch.Count > 0 Then
                                        Dim prop As ResultPropertyCollection = srch(0).Properties

                                        For Each key As String In prop.PropertyNames
                                            ' ResultPropertyCollection reports property names in
                                            ' lower case, hence the lower-case compare. The
                                            ' attribute is present only when a fine-grained
                                            ' password policy applies to the user.
                                            If key = "msds-resultantpso" Then
                                                DifferentPSO = True
                                                PolicyName = prop("msDS-ResultantPSO")(0).ToString
                                            End If
                                        Next
                                    End If

                                    srch.Dispose()
                                    Search.Dispose()

                                    If DifferentPSO = True Then

                                        ' Check if this PSO has already been added to the datatable $MaxAgeTable - in the event multiple users will share the same PSO, to make things faster, so we are not continually querying for the same details
                                        If (Passwordstate.Common.QueryValueExistsInDataTable(MaxAgeTable, "PSO", PolicyName) = False) Then

                                            Dim MaximumPasswordAge As Double = 0

                                            ' PolicyName holds the distinguished name of the PSO,
                                            ' which is appended to the server path.
                                            Dim PSODE As New DirectoryEntry("LDAP://" & DomainControllerFQDNToUse & ":636/" & PolicyName, Session("PrivilegedAccountUserName").ToString, Session("PrivilegedAccountPassword").ToString)

                                            Dim Search_PSO As New DirectorySearcher(PSODE)
                                            Search_PSO.Filter = "(objectClass=msDS-PasswordSettings)"
                                            Search_PSO.SearchScope = SearchScope.Subtree
                                            Search_PSO.PropertiesToLoad.AddRange(New String() {"msDS-MaximumPasswordAge"})

                                            Dim PSOResultCol As SearchResultCollection = Search_PSO.FindAll
                                            Dim tempExpireValue As Long = DirectCast(PSOResultCol(0).Properties("msDS-MaximumPasswordAge")(0), Long)
                                            Dim PSOExpireValue As Long = Math.Abs(tempExpireValue)
                                            ' msDS-MaximumPasswordAge uses the same negative
                                            ' 100-nanosecond units, so the absolute value divided
                                            ' by 864000000000 gives days. For example,
                                            ' -77760000000000 gives 90. The result keeps any
                                            ' fraction.
                                            Dim PSOPwdExpiryDays As Double = PSOExpireValue / 864000000000

                                            ' Add to our MaxAgeTable datatable so we don't have to query AD next time for the same settings
                                            MaxAgeTable.Rows.Add(New Object() {PolicyName, PSOPwdExpiryDays})

                                            MaxAge = PSOPwdExpiryDays

                                            PSOResultCol.Dispose()
                                            Search_PSO.Dispose()
                                            PSODE.Dispose()

                                        Else

                                            ' Retrieve the Maximum Age from our already populated $MaxAgeTable datatable
                                            MaxAge = ReturnMaximumPasswordAge(MaxAgeTable, PolicyName)

                                        End If


                                    Else
                                        ' When no PSO applies, the domain's default maximum age is
                                        ' used.
                                        MaxAge = MaximumPasswordAge_ConvertToDays
                                    End If

                                    ' Adding New User
                                    PasswordResetPortal.User.AddNewUserViaManualADSync(ObjectSIDDetailsPage, LoginName, strUserGivenName, strUserSurname, strUserEmailAddress, UserPrincipalName, LastPasswordChange, MaxAge, UserCannotChangePassword, PasswordNeverExpires)

                                    ' Added this here so we have the total list of users in our drop down list for the "From Account", as we are adding new records could be duplicate information
                                    userAccounts.Rows.Add(New Object() {ObjectSIDDetailsPage, LoginName, strUserGivenName, strUserSurname, strUserEmailAddress})
                                    userAccounts.AcceptChanges()

                                    PasswordResetPortal.SecurityGroup.AddUserToSecurityGroup(intSecurityGroupID, Session("SecurityGroupName"), strUserDisplayName, LoginName)

                                End If

                            End If

                        End If

                        SingleUser.Dispose()
                        SingleUser = Nothing

                        strUserDisplayName = ""
                        strUserGivenName = ""
                        strUserSurname = ""
                        strUserEmailAddress = ""

                    End If

                Else

                    ' This is the same guard as in CountNumberOfRequiredLicenses. The group being
                    ' walked is recorded first, so a membership cycle ends instead of recursing
                    ' again.
                    SecurityGroupProcessed.Rows.Add(New Object() {ObjectSID})

                    ' Check if this security group has already been added to the datatable $SecurityGroupProcessed - in the event a user is a member of two nested groups
                    If (Passwordstate.Common.QueryValueExistsInDataTable(SecurityGroupProcessed, "ObjectSID", User.Sid.Value) = False) Then

                        ' FQDN is ByVal. The value set here is kept for the remaining members of
                        ' this group as well as for the nested call.
                        FQDN = PasswordResetPortal.ActiveDirectory.GetDomainFQDN(User.DistinguishedName)

                        QuerySecurityGroupMembership(intSecurityGroupID, User.Name, FQDN, DomainControllerFQDN, User.Sid.Value)

                    End If

                End If

            Next

            myGroup.Dispose()

        End If

        principalContext.Dispose()
        principalContext = Nothing

        dtDomains.Dispose()
        dtDomains = Nothing

        MaxAgeTable.Dispose()
        MaxAgeTable = Nothing

    End Sub

    Public Function ReturnMaximumPasswordAge(ByVal dataTable As DataTable, ByVal PSO As String) As Integer

        Dim MaximumPasswordAge As Integer = 42

        For Each row As DataRow In dataTable.Rows

            If PSO = row("PSO").ToString Then
                ' Cached ages come back rounded by CInt. A PSO with no row falls through to the
                ' default of 42.
                Return CInt(row("MaximumPasswordAge").ToString)
            End If

        Next

        Return MaximumPasswordAge

    End Function

    ''' <summary>
    ''' The FQDN is matched against either the FQDN or the domain controller column. The last
    ''' matching row wins, and no match returns an empty string.
    ''' </summary>
    Public Function GetUsersNetBIOSDomain(ByVal FQDN As String) As String

        Dim ADDomainNetBIOS As String = ""
        Dim SQL As String = ""

        Try

            Dim Cn As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            Cn.Open()

            SQL = "SELECT * FROM [PR_ADDomains] WHERE (FQDN = ?) OR (DomainControllerFQDN = ?)"

            Dim Cmd As OleDbCommand
            Dim Dr As OleDbDataReader

            Cmd = New OleDbCommand(SQL, Cn)
            Cmd.Parameters.AddWithValue("@FQDN", FQDN)
            Cmd.Parameters.AddWithValue("@DomainControllerFQDN", FQDN)
            Dr = Cmd.ExecuteReader()

            If Dr.HasRows = True Then
                Do While Dr.Read()
                    ADDomainNetBIOS = Dr("ADDomainNetBIOS").ToString
                Loop
            End If
            Dr.Dispose()
            Cmd.Dispose()
            Cn.Dispose()

        Catch ex As System.Exception
            HttpContext.Current.Response.Redirect("/error/aderror.aspx?FQDN=" & HttpContext.Current.Server.UrlEncode(ADDomainComboBox.SelectedItem.Text) & "&netbiosname=" & HttpContext.Current.Server.UrlEncode(ADDomainComboBox.SelectedValue))
        End Try

        Return ADDomainNetBIOS

    End Function

    Public Function QueryIfUserExists(ByVal SID As String) As Boolean

        Dim bolUserExists As Boolean = False

        ' SIDs are compared without regard to case, and any match counts.
        Dim UserObject = From myRow In userAccounts _
        Where myRow.Field(Of String)("SID").ToLower = SID.ToLower()

        For Each User As DataRow In UserObject
            bolUserExists = True
        Next

        Return bolUserExists

    End Function

    Public Function QueryNewADSecurityGroupID(ByVal strSecurityGroupName As String, ByVal strADDomainNetBIOS As String) As Integer

        Dim NewSecurityGroupID As Integer = 0

        NewSecurityGroupID = PasswordResetPortal.SecurityGroup.QueryNewADSecurityGroupID(strSecurityGroupName, strADDomainNetBIOS)

        Return NewSecurityGroupID

    End Function

    Protected Sub SaveButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SaveButton.Click

        SaveSecurityGroup("Save")

    End Sub

    Protected Sub SaveAddButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SaveAddButton.Click

        SaveSecurityGroup("SaveAdd")

    End Sub

    ''' <summary>
    ''' This adds each selected group not yet held, counts and imports its members, and then
    ''' redirects. A Button value of "Save" returns to the list; anything else goes to addadsg.aspx.
    ''' </summary>
    Public Sub SaveSecurityGroup(ByVal Button As String)

        Dim InsufficientLicenses As Boolean = False

        For intCount = 0 To SecurityGroupListBox.SelectedItems.Count - 1

            InsufficientLicenses = False

            ' A group already held for this domain under the same name is skipped entirely.
            If PasswordResetPortal.SecurityGroup.QueryIfSecurityGroupExists(SecurityGroupListBox.SelectedItems(intCount).Text, ADDomainComboBox.SelectedValue) = False Then

                ' Quick check to see if we have sufficient licenses
                Session("TotalNumberOfAccountsToAdd") = 0
                Session("SecurityGroupName") = SecurityGroupListBox.SelectedItems(intCount).Text

                Dim DomainControllerFQDN As String = ""

                If ADDomainComboBox.SelectedItem.Attributes("DomainControllerFQDN").ToString = "" Then
                    DomainControllerFQDN = ADDomainComboBox.SelectedItem.Text
                Else
                    DomainControllerFQDN = ADDomainComboBox.SelectedItem.Attributes("DomainControllerFQDN").ToString
                End If

                CountNumberOfRequiredLicenses(Session("SecurityGroupName"), ADDomainComboBox.SelectedValue, DomainControllerFQDN, SecurityGroupListBox.SelectedItems(intCount).Value)
                ' The import below runs whatever this returns. The per-account licence test in
                ' QuerySecurityGroupMembership is what stops additions beyond the licence total.
                InsufficientLicenses = PasswordResetPortal.License.CheckLicenseCountForCSVImport(Session("TotalNumberOfAccountsToAdd"))


                ' Get Security Group Description either from the Active Directory value, or what the user has entered
                Dim strSecurityGroupDescription As String = ""

                If Description.Text = "" Then
                    strSecurityGroupDescription = SecurityGroupListBox.SelectedItems(intCount).Attributes("Description").ToString
                Else
                    strSecurityGroupDescription = Description.Text 'User typed something into our Description textbox
                End If

                ' Add security group
                PasswordResetPortal.SecurityGroup.AddSecurityGroup(Session("SecurityGroupName"), SecurityGroupListBox.SelectedItems(intCount).Value, strSecurityGroupDescription, ADDomainComboBox.SelectedValue, Passwordstate.Common.GetCurrentDateTime)

                ' The new ID is looked up by name and NetBIOS domain right after the insert.
                Session("SecurityGroupID") = QueryNewADSecurityGroupID(Session("SecurityGroupName"), ADDomainComboBox.SelectedValue)

                'Populate Security Group Membership
                QuerySecurityGroupMembership(Session("SecurityGroupID"), Session("SecurityGroupName"), ADDomainComboBox.SelectedItem.Text, ADDomainComboBox.SelectedItem.Attributes("DomainControllerFQDN").ToString, SecurityGroupListBox.SelectedItems(intCount).Value)

                Session("TotalNumberOfAccountsToAdd") = 0

                HttpContext.Current.Session.Timeout() = HttpContext.Current.Session("InactivityTimeout")

                If InsufficientLicenses = False Then

                    Dim str As String = "insufficientLicenses('" & Session("SecurityGroupName") & "');"
                    ScriptManager.RegisterStartupScript(Me, Me.GetType(), "RunJavascript", str, True)

                End If

                Session("SecurityGroupName") = ""

            End If

        Next

        If Button = "Save" Then
            Response.Redirect("default.aspx")
        Else
            Response.Redirect("addadsg.aspx")
        End If

    End Sub

    Protected Sub ADDomainComboBox_SelectedIndexChanged(sender As Object, e As Telerik.Web.UI.RadComboBoxSelectedIndexChangedEventArgs) Handles ADDomainComboBox.SelectedIndexChanged

        ' Later searches and imports use the credentials of the newly chosen domain.
        QueryPrivilegedAccountCredentials(ADDomainComboBox.SelectedItem.Attributes("PrivilegedAccountID"))

    End Sub

End Class
