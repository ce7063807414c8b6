' The rules Manual Synchronization rests on, each case through a sync of the main group (row 3) or
' of the group whose SID is in no directory (row 0), from the sample data with one change.
Public Class RuleTests
    ''' <summary>
    ''' bob's entry as it appears in the sample directory: his SID line, then his userAccountControl
    ''' line. Tests use it as find text, so it either anchors extra lines appended after it or is
    ''' replaced whole.
    ''' </summary>
    Const Bob As String = "S-1-5-21-1004336348-1177238915-682003330-1202" & vbLf & "userAccountControl: 512"

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test begins with a fresh database and
    ''' directory file. Edits made by one test never reach another.
    ''' </summary>
    Sub New()
        Site.Reset()
    End Sub

    <Theory>
    <InlineData(0)>
    <InlineData(-1)>
    Sub UnlimitedAndTrialLicencesCreateEveryNewMember(licences As Integer)
        ' Rows runs statements that are not queries too and returns an empty list for them. The
        ' licence count is put straight into the SQL text.
        Site.Rows("UPDATE PR_License SET UserLicenses = " & licences)
        Dim page = New Site().ClickMenu(3, 1)
        Assert.DoesNotContain("insufficient Licenses", page)
        ' The test relies on the accounts this sync creates being the only ones with UserAccountID
        ' above 7. It expects exactly these three users, in UserID order.
        Assert.Equal({"corp\frank", "corp\ivy", "eu\hans"}, Site.Rows("SELECT UserID FROM PR_UserAccounts WHERE UserAccountID > 7 ORDER BY UserID"))
    End Sub

    <Fact> Sub DepartedMemberKeepsTheAccountWhenTheSettingSaysSo()
        Site.Rows("UPDATE PR_SystemSettings SET PR_ADNoSecurityGroups = '1'")
        Call New Site().ClickMenu(3, 1)
        ' With the setting at '1', erin loses her membership row but keeps her account row, which
        ' is checked through her first name.
        Assert.Empty(Site.Rows("SELECT * FROM PR_SecurityGroupsMembership WHERE UserID = 'corp\erin'"))
        Assert.Equal({"Erin"}, Site.Rows("SELECT FirstName FROM PR_UserAccounts WHERE UserID = 'corp\erin'"))
    End Sub

    ''' <summary>bob's stored days and whether his pwdLastSet is kept, after a change in the directory.</summary>
    <Theory>
    <InlineData("cannot change password", Bob, "S-1-5-21-1004336348-1177238915-682003330-1202" & vbLf & "userAccountControl: 576", "", "", "0|0")>
    <InlineData("no last-set date", Bob & vbLf & "pwdLastSet: 157153824000000000", Bob & vbLf & "pwdLastSet: 0", "", "", "0|0")>
    <InlineData("over 100000 days", "maxPwdAge: -36288000000000", "maxPwdAge: -9223372036854775808", Bob & vbLf & "pwdLastSet: 157153824000000000", Bob & vbLf & "pwdLastSet: 133537248000000000", "0|0")>
    <InlineData("PSO already read for another member", Bob, Bob & vbLf & "msDS-ResultantPSO: CN=Finance PSO,CN=Password Settings Container,CN=System,DC=corp,DC=example,DC=com", "", "", "60|1")>
    Sub PasswordExpiryIsStoredOnlyWhenThePasswordCanExpire(change As String, find As String, replace As String, find2 As String, replace2 As String, expected As String)
        Site.EditDirectory(find, replace)
        ' The second pair is used only when find2 is set. Passing an empty find to EditDirectory
        ' would make String.Replace throw ArgumentException.
        If find2 <> "" Then Site.EditDirectory(find2, replace2)
        Call New Site().ClickMenu(3, 1)
        ' The boolean comes back from SQLite as 0 or 1. So "60|1" means 60 stored days with
        ' pwdLastSet kept, and "0|0" means no days and pwdLastSet cleared.
        Assert.Equal({expected}, Site.Rows("SELECT maxPwdAgeInDays, pwdLastSet IS NOT NULL FROM PR_UserAccounts WHERE UserID = 'corp\bob'"))
    End Sub

    <Fact> Sub RefusedPrivilegedAccountSendsToTheDirectoryErrorPageAndChangesNothing()
        Site.EditDirectory("userPassword: Corp#Reset2026", "userPassword: Changed")
        Dim browser As New Site()
        ' Send never follows redirects, so the redirect target stays readable in Location.
        browser.ClickMenu(3, 1)
        Assert.EndsWith("/error/adqueryerror.aspx", browser.Location)
        ' The group keeps its sample name and sync time, which shows the refused sync wrote
        ' nothing.
        Assert.Equal({"Reset Users|2026-11-30 09:15:00"}, Site.Rows("SELECT SecurityGroupName, CAST(ADSyncTime AS TEXT) FROM PR_SecurityGroups WHERE SecurityGroupID = 1"))
    End Sub

    <Fact> Sub GroupMissingFromTheDirectoryChangesNothing()
        Dim before = Site.Rows("SELECT * FROM PR_SecurityGroupsMembership")
        Dim page = New Site().ClickMenu(0, 1)
        ' Even with nothing changed, the page still calls the client-side completion script.
        Assert.Contains("syncProcessComplete();", page)
        Assert.Equal({"2026-10-01 14:00:00"}, Site.Rows("SELECT CAST(ADSyncTime AS TEXT) FROM PR_SecurityGroups WHERE SecurityGroupID = 4"))
        Assert.Equal(before, Site.Rows("SELECT * FROM PR_SecurityGroupsMembership"))
    End Sub

    ''' <summary>A member's policy object is missing from the directory: in the main group itself, or in the nested EU Staff.</summary>
    <Theory>
    <InlineData("msDS-ResultantPSO: CN=Finance PSO", "msDS-ResultantPSO: CN=Gone PSO")>
    <InlineData("sAMAccountName: hans", "sAMAccountName: hans" & vbLf & "msDS-ResultantPSO: CN=Gone PSO")>
    Sub FailedMemberReadAddsAndRemovesNobody(find As String, replace As String)
        ' First row: a PSO in the main group is renamed to one the directory lacks. Second row:
        ' hans, in nested EU Staff, gets such a PSO added.
        Site.EditDirectory(find, replace)
        Dim before = Site.Rows("SELECT * FROM PR_SecurityGroupsMembership")
        Call New Site().ClickMenu(3, 1)
        Assert.Equal(before, Site.Rows("SELECT * FROM PR_SecurityGroupsMembership"))
        ' The sync time moves to today even though memberships stay as they were. substr keeps the
        ' yyyy-MM-dd part for the comparison.
        Assert.Equal({"Password Reset Users|" & Date.Today.ToString("yyyy-MM-dd")}, Site.Rows("SELECT SecurityGroupName, substr(ADSyncTime, 1, 10) FROM PR_SecurityGroups WHERE SecurityGroupID = 1"))
        ' Exactly one Error-level row is logged for the failed read.
        Assert.Single(Site.Rows("SELECT * FROM DebugInfo WHERE Level = 'Error'"))
    End Sub

    <Fact> Sub GroupReachedByTwoPathsIsWalkedOnce()
        ' Helpdesk Staff (carol, dave) takes carol's place in the main group and is nested in EU Staff too.
        Site.EditDirectory("member: CN=Carol Chen,CN=Users,DC=corp,DC=example,DC=com" & vbLf & "member: CN=Frank", "member: CN=Helpdesk Staff,OU=Groups,DC=corp,DC=example,DC=com" & vbLf & "member: CN=Frank",
                           "member: CN=Hans Huber,CN=Users,DC=eu,DC=corp,DC=example,DC=com", "member: CN=Hans Huber,CN=Users,DC=eu,DC=corp,DC=example,DC=com" & vbLf & "member: CN=Helpdesk Staff,OU=Groups,DC=corp,DC=example,DC=com")
        ' Helpdesk Staff is now reached both directly from the main group and through EU Staff.
        Call New Site().ClickMenu(3, 1)
        ' A single row shows carol was added once, not once per path.
        Assert.Single(Site.Rows("SELECT * FROM PR_SecurityGroupsMembership WHERE SecurityGroupID = 1 AND UserID = 'corp\carol'"))
    End Sub
End Class
