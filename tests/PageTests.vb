' One test a job of the page, through the running site (bash start.sh), then the rules beneath them.
Imports System.Net
Imports PasswordResetPortal
Imports Xunit

''' <summary>
''' xUnit builds a new instance of this class for each Fact, so ResetDatabase runs both before and
''' after every test, and no test depends on what an earlier one wrote.
''' </summary>
Public Class PageTests
    Implements IDisposable

    ' Each test starts from the start data and leaves it behind, so no licence outlives a test.
    Public Sub New()
        ResetDatabase()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ResetDatabase()
    End Sub

    ''' <summary>
    ''' Every save posts the group name "x", domain CORP, the description, and the clicked button as
    ''' __EVENTTARGET. It then adds one SecurityGroupListBox pair per SID, so a multi-selection
    ''' repeats that field name. With no SIDs nothing is selected.
    ''' </summary>
    Private Function Save(ByVal page As Browser, ByVal button As String, ByVal description As String, ByVal ParamArray sids() As String) As Browser
        Dim fields As New List(Of String) From {"SecurityGroupName", "x", "ADDomainComboBox", "CORP", "Description", description, "__EVENTTARGET", button}
        For Each sid As String In sids
            fields.AddRange({"SecurityGroupListBox", sid})
        Next
        Return page.Post(fields.ToArray)
    End Function

    ''' <summary>
    ''' Each row's columns are joined with "|", so an empty or null column leaves two bars together,
    ''' as in "Finance Managers||CORP".
    ''' </summary>
    Private Function Rows(ByVal statement As String) As List(Of String)
        Dim found As New List(Of String)
        For Each row As DataRow In Sql(statement).Rows
            found.Add(String.Join("|", row.ItemArray))
        Next
        Return found
    End Function

    <Fact>
    Public Sub OpenListsTheDomainsForSecurityAdminsOnly()
        Dim page As New Browser
        Assert.Equal(HttpStatusCode.OK, page.Status)
        ' Options maps option value to text, so this asserts that the option with value CORP shows
        ' "corp.portal.test".
        Assert.Equal("corp.portal.test", page.Options("ADDomainComboBox")("CORP"))
        Assert.Equal("Status: Records found", page.Search("fin").StatusLabel)
        Assert.Equal("/error/nonsecurityadmin.aspx", New Browser("CORP\bob").Location)
        ' The domains are removed only after the earlier checks, because each new Browser loads
        ' the page as soon as it is built.
        Sql("TRUNCATE TABLE [PR_ADDomains]")
        Assert.Equal("/error/recordnotfound.aspx", New Browser().Location)
    End Sub

    <Fact>
    Public Sub ChangingTheDomainUsesItsPrivilegedAccount()
        Sql("INSERT INTO [PR_PrivilegedAccounts] ([UserName], [Password]) VALUES (?, ?)", "CORP\Administrator", "wrong")
        ' The new domain points at the account inserted just above, whose password is "wrong", so
        ' any directory work on OTHER is expected to fail.
        Sql("INSERT INTO [PR_ADDomains] ([ADDomainNetBIOS], [FQDN], [ADDomainLDAP], [PrivilegedAccountID], [DomainControllerFQDN]) VALUES (?, ?, ?, ?, ?)", "OTHER", "other.portal.test", "dc=other,dc=portal,dc=test", 2, "dc1.corp.portal.test")
        Dim page As New Browser
        ' Assert.Equal compares the keys in order, so the combo must list CORP before OTHER.
        Assert.Equal({"CORP", "OTHER"}, page.Options("ADDomainComboBox").Keys)
        page.Post("ADDomainComboBox", "OTHER", "__EVENTTARGET", "ADDomainComboBox")
        ' Switching to OTHER and back to CORP must leave CORP searches working, so the selected
        ' domain alone decides which account is used.
        page.Post("ADDomainComboBox", "CORP", "__EVENTTARGET", "ADDomainComboBox")
        Assert.Equal("Status: Records found", page.Search("fin").StatusLabel)
        page.Post("ADDomainComboBox", "OTHER", "__EVENTTARGET", "ADDomainComboBox")
        ' A failed directory search on OTHER redirects to the error page, carrying the domain's
        ' FQDN and NetBIOS name in the query string.
        Assert.Equal("/error/aderror.aspx?FQDN=other.portal.test&netbiosname=OTHER", page.Search("fin", "OTHER").Location)
    End Sub

    <Fact>
    Public Sub SearchListsTheGroupsWhoseNameHoldsTheText()
        Dim page As Browser = New Browser().Search("fin")
        ' "fin" finds "Finance", so the match ignores case. The results are sorted before
        ' comparing because the page's order is not pinned.
        Assert.Equal({"Finance", "Finance Managers"}, page.Options("SecurityGroupListBox").Values.OrderBy(Function(name) name))
        Assert.All(page.Options("SecurityGroupListBox").Keys, Sub(sid) Assert.Matches("^S-1-5-21-\d+-\d+-\d+-\d+$", sid))
        Assert.Equal("Status: Records found", page.StatusLabel)
        ' The parentheses in "(uk)" must match literally and return only "Payroll (UK)".
        Assert.Equal({"Payroll (UK)"}, page.Search("(uk)").Options("SecurityGroupListBox").Values)
        Assert.Empty(page.Search("nosuchgroup").Options("SecurityGroupListBox"))
        Assert.Equal("Status: Security Group not found", page.StatusLabel)
        Assert.Empty(page.Search("*").Options("SecurityGroupListBox"))
        ' The "*" case expects a status ending in a full stop, unlike the plain not-found text
        ' above, so both wordings are pinned.
        Assert.Equal("Status: Security Group not found.", page.StatusLabel)
        ' An empty search after a successful one must clear the list rather than keep the earlier
        ' results.
        Assert.Empty(page.Search("fin").Search("").Options("SecurityGroupListBox"))
    End Sub

    <Fact>
    Public Sub SaveAddsEachSelectedGroupOnceAndNoAccountUnlicensed()
        Dim page As Browser = New Browser().Search("fin")
        Dim sids() As String = page.Options("SecurityGroupListBox").Keys.ToArray
        Assert.Equal("/default.aspx", Save(page, "SaveButton", "", sids).Location)
        Dim groups As List(Of String) = Rows("SELECT [SecurityGroupName], [Description], [ADDomainNetBIOS] FROM [PR_SecurityGroups] ORDER BY [SecurityGroupName]")
        ' Finance gets "Finance staff" although a blank description was posted, while Finance
        ' Managers stays blank.
        Assert.Equal({"Finance|Finance staff|CORP", "Finance Managers||CORP"}, groups)
        Assert.Equal(sids.OrderBy(Function(sid) sid), Rows("SELECT [ObjectSID] FROM [PR_SecurityGroups] ORDER BY [ObjectSID]"))
        ' DateAdded must fall within five minutes before and one minute after the test's clock.
        Assert.InRange(CDate(Sql("SELECT MIN([DateAdded]) FROM [PR_SecurityGroups]").Rows(0)(0)), Now.AddMinutes(-5), Now.AddMinutes(1))
        ' The start data has no licence row, so saving groups must import no members into
        ' PR_Users.
        Assert.Empty(Rows("SELECT * FROM [PR_Users]"))

        ' Save & Add: a group already held is skipped whole; a typed description is kept.
        page = New Browser().Search("fin")
        ' Posting SIDs that are already saved still redirects to the Save & Add page. The rows
        ' checked below show that Finance keeps "Finance staff" and not "Typed".
        Assert.Equal("/addadsg.aspx", Save(page, "SaveAddButton", "Typed", sids).Location)
        page = New Browser().Search("(uk)")
        Assert.Equal("/addadsg.aspx", Save(page, "SaveAddButton", "Typed", page.Options("SecurityGroupListBox").Keys.ToArray).Location)
        Assert.Equal({"Finance|Finance staff|CORP", "Finance Managers||CORP", "Payroll (UK)|Typed|CORP"}, Rows("SELECT [SecurityGroupName], [Description], [ADDomainNetBIOS] FROM [PR_SecurityGroups] ORDER BY [SecurityGroupName]"))
    End Sub

    <Fact>
    Public Sub SaveImportsNestedMembersWithinTheLicenceTotal()
        Sql("INSERT INTO [PR_License] ([NumberOfLicenses]) VALUES (?)", 2)

        ' CycleA holds alice and CycleB, which holds carol (under the 90-day PSO) and CycleA again.
        Dim page As Browser = New Browser().Search("cyclea")
        ' The CycleA and CycleB loop must still end in a redirect, with each account stored once.
        Assert.Equal("/default.aspx", Save(page, "SaveButton", "", page.Options("SecurityGroupListBox").Keys.ToArray).Location)
        Assert.Equal({"CORP\alice|42", "CORP\carol|90"}, Rows("SELECT [LoginName], [MaximumPasswordAge] FROM [PR_Users] ORDER BY [LoginName]"))

        ' Finance holds alice, bob, a computer and Finance Managers (carol): bob is past the total.
        page = New Browser().Search("finance")
        ' A search for "finance" also returns Finance Managers, so the Finance SID is picked by
        ' its text.
        Dim finance As String = page.Options("SecurityGroupListBox").First(Function(group) group.Value = "Finance").Key
        Assert.Equal("/default.aspx", Save(page, "SaveButton", "", finance).Location)
        ' The licence total is 2 and alice and carol already hold it, so bob is not added and the
        ' count stays at 2.
        Assert.Equal(2, Rows("SELECT * FROM [PR_Users]").Count)
        ' Finance's membership rows list only accounts that hold a licence, leaving out bob and
        ' the computer.
        Assert.Equal({"CycleA|CORP\alice", "CycleA|CORP\carol", "Finance|CORP\alice", "Finance|CORP\carol"}, Rows("SELECT [SecurityGroupName], [LoginName] FROM [PR_SecurityGroupMembers] ORDER BY [SecurityGroupName], [LoginName]"))
    End Sub

    <Fact>
    Public Sub CancelReturnsToTheList()
        ' Cancel posts only the event target, with no search text or selection.
        Assert.Equal("/default.aspx", New Browser().Post("__EVENTTARGET", "CancelButton").Location)
    End Sub

    <Fact>
    Public Sub DomainOfAnAccountIsTheLongestMatchingRoot()
        Sql("INSERT INTO [PR_ADDomains] ([ADDomainNetBIOS], [FQDN], [ADDomainLDAP]) VALUES (?, ?, ?)", "PORTAL", "portal.test", "dc=portal,dc=test")
        Sql("INSERT INTO [PR_ADDomains] ([ADDomainNetBIOS], [FQDN], [ADDomainLDAP]) VALUES (?, ?, ?)", "SUB", "sub.corp.portal.test", "dc=sub,dc=corp,dc=portal,dc=test")
        Dim domains As DataTable = ActiveDirectory.QueryAllDomainsSortedByFQDNLength()
        ' The mixed-case DN matches the SUB, CORP and PORTAL roots alike, and the test expects the
        ' deepest one, SUB, to win.
        Assert.Equal("SUB\x", ActiveDirectory.GetUsersDomainNetBIOSFromDistinguishedName(domains, "x", "CN=x,CN=Users,DC=Sub,DC=Corp,DC=Portal,DC=Test", "", ""))
        Assert.Equal("CORP\y", ActiveDirectory.GetUsersDomainNetBIOSFromDistinguishedName(domains, "y", "CN=y,DC=corp,DC=portal,DC=test", "", ""))
        Assert.Equal("PORTAL\z", ActiveDirectory.GetUsersDomainNetBIOSFromDistinguishedName(domains, "z", "CN=z,DC=portal,DC=test", "", ""))
        ' A DN under no known root yields an empty string rather than a guessed domain.
        Assert.Equal("", ActiveDirectory.GetUsersDomainNetBIOSFromDistinguishedName(domains, "w", "CN=w,DC=example,DC=com", "", ""))
        ' The FQDN is expected to be built from the DC parts alone, skipping the CN and OU parts.
        Assert.Equal("sub.corp.portal.test", ActiveDirectory.GetDomainFQDN("CN=G,OU=X,DC=sub,DC=corp,DC=portal,DC=test"))
    End Sub

    <Fact>
    Public Sub LicenceTotalLeavesRoomOrRefuses()
        ' Even with no licence row, the total is expected to be neither 0 nor -1.
        Assert.DoesNotContain(License.QueryNumberOfLicenses(), {0, -1})
        Assert.False(License.CheckLicenseCountForCSVImport(1))
        Sql("INSERT INTO [PR_Users] ([SID]) VALUES (?)", "S-1-5-21-1")
        Sql("INSERT INTO [PR_License] ([NumberOfLicenses]) VALUES (?)", 2)
        ' One user is stored and the total is 2, so importing 1 more gives 2, which fits.
        ' Importing 2 gives 3, which is refused on the next line.
        Assert.True(License.CheckLicenseCountForCSVImport(1))
        Assert.False(License.CheckLicenseCountForCSVImport(2))
        Sql("UPDATE [PR_License] SET [NumberOfLicenses] = ?", 0)
        ' A total of 0 is expected to accept any count, here 100.
        Assert.True(License.CheckLicenseCountForCSVImport(100))
    End Sub

End Class
