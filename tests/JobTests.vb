' One test a job of the page, through the served site as a browser drives it. Grid rows are sorted
' by name: 0 Contractors, 1 EU Staff, 2 Helpdesk Staff, 3 Reset Users (see db/sample.sql).
Public Class JobTests
    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so every test starts from
    ''' Site.Reset().
    ''' </summary>
    Sub New()
        Site.Reset()
    End Sub

    ''' <summary>
    ''' Counts only data rows, which the grid stub marks rgRow and rgAltRow in turn, so the "No
    ''' records to display." row and rows on other pages are not counted.
    ''' </summary>
    Shared Function RowCount(page As String) As Integer
        Return Regex.Matches(page, "class=""rg(Alt)?Row""").Count
    End Function

    <Fact> Sub OpenListsGroupsWithDomainAndSyncTimeInTheUsersCultureElseTheSystems()
        Dim browser As New Site()
        Dim page = browser.Open()
        Assert.Contains("styles/portal.css", page)
        ' With corp\admin's own culture, the sync time reads day/month with a 24-hour clock.
        Assert.Matches(">Reset Users</a>\s*</td><td>CORP</td><td>30/11/2026 09:15</td>", page)
        ' The EU Staff row shows --- in the sync-time column.
        Assert.Matches(">EU Staff</a>\s*</td><td>EU</td><td>---</td>", page)
        Site.Rows("UPDATE UserAccounts SET UserCultureInfo = '' WHERE UserID = 'corp\admin'")
        ' Once UserCultureInfo is blank, the expected text is month/day with AM/PM, so this
        ' assertion holds only where the server's own culture formats dates that way.
        Assert.Matches(">Reset Users</a>\s*</td><td>CORP</td><td>11/30/2026 9:15 AM</td>", New Site().Open())
    End Sub

    <Fact> Sub OnlySecurityAdminsGetInAndNobodySignedInIsChallenged()
        Dim helpdesk As New Site("corp\helpdesk")
        helpdesk.Open()
        Assert.Equal(302, helpdesk.Status)
        Assert.EndsWith("/error/nonsecurityadmin.aspx", helpdesk.Location)
        Dim nobody As New Site(Nothing)
        nobody.Open()
        ' BasicSignInModule answers 401 with a Basic challenge when no usable Basic Authorization
        ' header arrives.
        Assert.Equal(401, nobody.Status)
    End Sub

    <Fact> Sub PassiveNodeIsReadOnly()
        Site.Rows("UPDATE PR_SystemSettings SET PassiveNode = 1")
        Dim page = New Site().Open()
        Assert.Matches("<select [^>]*name=""GridActionsComboBox""[^>]*disabled", page)
        Assert.Matches("<a id=""AddADSGButton"" class=""[^""]*stLink_Disabled""", page)
        Assert.DoesNotContain("__doPostBack(&#39;AddADSGButton", page)
        ' One disabled span per grid row: the four sample groups. View Members stays a link on
        ' every row, so it remains usable on a passive node.
        Assert.Equal(4, Regex.Matches(page, "<span class=""rmDisabled"">Manual Synchronization</span>").Count)
        Assert.Equal(4, Regex.Matches(page, "<span class=""rmDisabled"">Delete</span>").Count)
        Assert.Equal(4, Regex.Matches(page, ">View Members</a>").Count)
    End Sub

    <Fact> Sub AddGoesToTheAddGroupPage()
        Dim browser As New Site()
        browser.Open()
        browser.PostBack("AddADSGButton")
        Assert.Equal(302, browser.Status)
        Assert.EndsWith("/admin/passwordresetportal/securitygroups/addgroup.aspx", browser.Location)
    End Sub

    <Fact> Sub ViewMembersGoesToTheMembersPage()
        Dim browser As New Site()
        ' Row 3 (Reset Users), menu item 0. The tests use item 0 for View Members, 1 for Manual
        ' Synchronization and 2 for Delete.
        browser.ClickMenu(3, 0)
        Assert.EndsWith("/admin/passwordresetportal/securitygroups/viewmembers.aspx", browser.Location)
    End Sub

    <Fact> Sub EditGoesToTheEditPage()
        Dim browser As New Site()
        browser.Open()
        ' The grid stub names its rows "r" plus their index on the page, so r3 is the Reset Users
        ' row.
        browser.PostBack("RadGrid1$r3$EditSecurityGroupLink")
        Assert.EndsWith("/admin/passwordresetportal/securitygroups/editadsg.aspx", browser.Location)
    End Sub

    <Fact> Sub ManualSynchronizationBringsTheGroupInLineWithTheDirectory()
        Dim page = New Site().ClickMenu(3, 1)
        Assert.Contains("syncProcessComplete();", page)
        Assert.Contains("insufficient Licenses", page)
        Assert.Contains(">Password Reset Users</a>", page)
        ' The group is renamed from the directory, and substr takes the yyyy-MM-dd part that the
        ' OleDb stub writes for dates, so it can be compared with today's date.
        Assert.Equal({"Password Reset Users|" & Date.Today.ToString("yyyy-MM-dd")}, Site.Rows("SELECT SecurityGroupName, substr(ADSyncTime, 1, 10) FROM PR_SecurityGroups WHERE SecurityGroupID = 1"))
        ' Carol joins through her existing account, frank and eu\hans (nested, child domain) are created, ivy
        ' finds no licence left; dave leaves but stays in Helpdesk Staff, erin leaves and her account goes.
        Assert.Equal({"corp\alice", "corp\bob", "corp\carol", "corp\frank", "corp\george", "corp\henry", "eu\hans"}, Site.Rows("SELECT UserID FROM PR_SecurityGroupsMembership WHERE SecurityGroupID = 1 ORDER BY UserID"))
        Assert.Equal({"corp\carol", "corp\dave"}, Site.Rows("SELECT UserID FROM PR_SecurityGroupsMembership WHERE SecurityGroupID = 2 ORDER BY UserID"))
        ' UserID, surname, e-mail, days (PSO 60, CORP 42, EU 90), pwdLastSet stored, never expires.
        Assert.Equal({"corp\alice|Archer|alice.archer@corp.example.com|60|1|0",
                      "corp\bob|Baker-Smith|bob.baker-smith@corp.example.com|42|1|0",
                      "corp\carol|Chen|carol.chen@corp.example.com|0|0|0",
                      "corp\dave|Dunn||0|0|0",
                      "corp\frank|Fischer|frank.fischer@corp.example.com|42|0|0",
                      "corp\george|Green|george.green@corp.example.com|42|1|0",
                      "corp\henry|Hall|henry.hall@corp.example.com|0|0|1",
                      "eu\hans|Huber|hans.huber@eu.corp.example.com|90|1|0"},
                     Site.Rows("SELECT UserID, Surname, EmailAddress, maxPwdAgeInDays, pwdLastSet IS NOT NULL, PasswordNeverExpires IN (1, 'True') FROM PR_UserAccounts ORDER BY UserID"))
        ' george's changed UserID is carried into his verification policy ACL and auditing.
        Assert.Equal({"corp\george"}, Site.Rows("SELECT UserID FROM PR_VerificationPoliciesACL WHERE ACLID = 1"))
        Assert.Equal({"corp\george|Password reset by corp\george through the portal."}, Site.Rows("SELECT UserID, Description FROM PR_Auditing WHERE AuditID = 1"))
    End Sub

    <Fact> Sub DeleteRemovesTheGroupAndTheGridShowsTheRest()
        ' Row 2 is Helpdesk Staff, so after the delete three of the four sample groups remain.
        Dim page = New Site().ClickMenu(2, 2)
        Assert.DoesNotContain("Helpdesk Staff", page)
        Assert.Equal(3, RowCount(page))
        Assert.Empty(Site.Rows("SELECT * FROM PR_SecurityGroups WHERE SecurityGroupID = 2"))
    End Sub

    <Fact> Sub GridLayoutIsSavedPerUserAndAppliedOnTheNextVisit()
        For i = 1 To 2
            ' Each pass copies every existing group, so 4 rows become 8 and then 16.
            Site.Rows("INSERT INTO PR_SecurityGroups (SecurityGroupName, ADDomainNetBIOS, ObjectSID) SELECT 'Extra ' || SecurityGroupName, ADDomainNetBIOS, ObjectSID FROM PR_SecurityGroups")
        Next
        Dim browser As New Site()
        ' The default page size of 10 shows 10 of the 16 rows.
        Assert.Equal(10, RowCount(browser.Open()))
        ' Page$2 sets CurrentPageIndex to 1, so the grid starts at row 10 and shows Min(10, 16 -
        ' 10) = 6 rows.
        Assert.Equal(6, RowCount(browser.PostBack("RadGrid1", "Page$2")))
        ' Choosing 20 fits all 16 rows on one page and stores the choice as a GridSettings row for
        ' corp\admin.
        Assert.Equal(16, RowCount(browser.PostBack("GridActionsComboBox", "", "&GridActionsComboBox=20")))
        Assert.Contains("displayPopupMessage('Grid Settings Successfully Saved.');", browser.Body)
        Assert.Equal({"corp\admin|PR_SecurityGroups|1920x1080|20"}, Site.Rows("SELECT * FROM GridSettings"))
        ' A new visit by the same user gets the saved page size back.
        Assert.Equal(16, RowCount(New Site().Open()))
        browser.PostBack("GridActionsComboBox", "", "&GridActionsComboBox=0")
        ' Choosing 0 is stored as page size 0.
        Assert.Equal({"0"}, Site.Rows("SELECT PageSize FROM GridSettings"))
        Site.Rows("INSERT INTO SecurityAdministrators VALUES ('corp\helpdesk', 'PR Security Groups')")
        ' corp\helpdesk has no saved row of its own, so it gets the default 10 rows.
        Assert.Equal(10, RowCount(New Site("corp\helpdesk").Open()))
    End Sub

    <Fact> Sub FilteringOffersOnlyTheKeptFunctions()
        Dim page = New Site().Open()
        Dim offered = Regex.Match(page, "<select name=""RadGrid1_ff_SecurityGroupName"">(.*?)</select>").Groups(1).Value
        ' The grid stub fills FilterMenu with 18 names, so this passes only if Between through
        ' Custom are taken out before rendering.
        Assert.Equal({"NoFilter", "Contains", "DoesNotContain", "StartsWith", "EndsWith", "EqualTo", "NotEqualTo", "GreaterThan", "LessThan", "GreaterThanOrEqualTo", "LessThanOrEqualTo"},
                     Regex.Matches(offered, "<option[^>]*>(\w+)</option>").Cast(Of Match).Select(Function(m) m.Groups(1).Value))
    End Sub

    <Fact> Sub DebugButtonsGoToTheirPages()
        Dim browser As New Site()
        browser.Open()
        browser.PostBack("DebugSyncDataButton")
        Assert.EndsWith("/admin/securitygroups/debugadsyncdata.aspx?NavFrom=PasswordReset", browser.Location)
        ' The page is opened again so the second button posts back from a freshly served page.
        browser.Open()
        browser.PostBack("DebugGroupMembershipButton")
        Assert.EndsWith("/admin/passwordresetportal/securitygroups/testad.aspx", browser.Location)
    End Sub
End Class
