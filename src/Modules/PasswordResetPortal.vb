' Password reset portal modules: settings, privileged accounts, security groups and their members,
' licence count, user accounts, domains.
Imports System.Linq
Imports System.Web
Imports Passwordstate

Namespace PasswordResetPortal

    Public Class SystemSetting
        ''' <summary>
        ''' Copies the first PR_SystemSettings row into the session; an empty table makes Rows(0)
        ''' throw, and a NULL timeout or PassiveNode makes CInt or CBool throw.
        ''' </summary>
        Public Shared Sub QuerySystemSettingsSessionVariables()
            Dim row = Common.QueryTable("SELECT CultureInfo, InactivityTimeout, PassiveNode, PR_ADNoSecurityGroups FROM [PR_SystemSettings]").Rows(0)
            Dim session = HttpContext.Current.Session
            session("CultureInfo") = row("CultureInfo").ToString()
            session("InactivityTimeout") = CInt(row("InactivityTimeout"))
            session("PassiveNode") = CBool(row("PassiveNode"))
            session("PR_ADNoSecurityGroups") = row("PR_ADNoSecurityGroups").ToString()
        End Sub
    End Class

    Public Class PrivilegedAccount
        Public Shared Function QueryPrivilegedAccount(privilegedAccountID As String, filter As String) As DataTable
            ' Passwords are decrypted in place, so the returned table holds plain text; a NULL
            ' Password becomes "" through CheckNullByte, and AES_Decrypt returns that ""
            ' unchanged.
            Dim table = Common.QueryTable("SELECT UserName, Password FROM [PR_PrivilegedAccounts] WHERE (PrivilegedAccountID = ?)", privilegedAccountID)
            For Each row As DataRow In table.Rows
                row("Password") = Crypto.AES_Decrypt(Common.CheckNullByte(row("Password")))
            Next
            Return table
        End Function
    End Class

    Public Class VerificationPolicy
        Public Shared Sub QueryOTPDefaults()
            ' Same single-row read as QuerySystemSettingsSessionVariables, with the same throws on
            ' an empty table or NULL values.
            Dim row = Common.QueryTable("SELECT OTPLength, OTPExpiryMinutes FROM [PR_SystemSettings]").Rows(0)
            HttpContext.Current.Session("OTPLength") = CInt(row("OTPLength"))
            HttpContext.Current.Session("OTPExpiryMinutes") = CInt(row("OTPExpiryMinutes"))
        End Sub
    End Class

    Public Class SecurityGroup
        ''' <summary>
        ''' Records the entry under the userID passed in: the affected user for membership and
        ''' account changes, and the session user for group deletion.
        ''' </summary>
        Friend Shared Sub Audit(userID As String, description As String)
            Common.Exec("INSERT INTO [PR_Auditing] (AuditDateTime, UserID, Description) VALUES (GETDATE(), ?, ?)", userID, description)
        End Sub

        Public Shared Function QuerySecurityGroups(filter As String) As DataTable
            ' The LEFT JOIN keeps groups whose domain has no PR_ADDomains row, with DBNull in the
            ' domain columns; LOWER makes the name order case-insensitive.
            Return Common.QueryTable("SELECT PR_SecurityGroups.SecurityGroupID, PR_SecurityGroups.SecurityGroupName, PR_SecurityGroups.ADDomainNetBIOS, PR_SecurityGroups.ObjectSID, PR_SecurityGroups.ADSyncTime, " &
                "PR_ADDomains.FQDN, PR_ADDomains.ADDomainLDAP, PR_ADDomains.DomainControllerFQDN, PR_ADDomains.PrivilegedAccountID FROM [PR_SecurityGroups] " &
                "LEFT JOIN [PR_ADDomains] ON PR_ADDomains.ADDomainNetBIOS = PR_SecurityGroups.ADDomainNetBIOS ORDER BY LOWER(PR_SecurityGroups.SecurityGroupName)")
        End Function

        Public Shared Sub DeleteSecurityGroup(securityGroupID As Object, securityGroupName As String)
            ' Memberships go first so no membership row is left naming a deleted group; the audit
            ' records the session user.
            Common.Exec("DELETE FROM [PR_SecurityGroupsMembership] WHERE (SecurityGroupID = ?)", securityGroupID)
            Common.Exec("DELETE FROM [PR_SecurityGroups] WHERE (SecurityGroupID = ?)", securityGroupID)
            Audit(Common.SessionUserID, "Security Group '" & securityGroupName & "' deleted.")
        End Sub

        Public Shared Sub AddUserToSecurityGroup(securityGroupID As Object, securityGroupName As String, userName As String, userID As String)
            ' The user ID is lower-cased for both the membership row and the audit, matching the
            ' lower-case IDs AddNewUserViaManualADSync stores, so RemoveUserFromSecurityGroup can
            ' find the row.
            Common.Exec("INSERT INTO [PR_SecurityGroupsMembership] (SecurityGroupID, UserID) VALUES (?, ?)", securityGroupID, userID.ToLower())
            Audit(userID.ToLower(), "User " & userName & " (" & userID.ToLower() & ") added to Security Group '" & securityGroupName & "' by manual synchronization.")
        End Sub

        Public Shared Sub RemoveUserFromSecurityGroup(securityGroupID As Object, securityGroupName As String, userName As String, userID As String)
            Common.Exec("DELETE FROM [PR_SecurityGroupsMembership] WHERE (SecurityGroupID = ?) AND (UserID = ?)", securityGroupID, userID.ToLower())
            Audit(userID.ToLower(), "User " & userName & " (" & userID.ToLower() & ") removed from Security Group '" & securityGroupName & "' by manual synchronization.")
        End Sub
    End Class

    Public Class License
        ' As stored: 0 = unlimited, -1 = trial key, n = n user accounts.
        Public Shared Function QueryNumberOfLicenses() As Integer
            ' Reads only the first row; no row throws rather than returning 0, which would mean
            ' unlimited.
            Dim table = Common.QueryTable("SELECT UserLicenses FROM [PR_License]")
            If table.Rows.Count = 0 Then Throw New InvalidOperationException("No licence is recorded.")
            Return CInt(table.Rows(0)("UserLicenses"))
        End Function
    End Class

    Public Class User
        Public Shared Function QueryNumberOfUsers() As Integer
            ' COUNT(*) always returns one row, so Rows(0) exists even when there are no users.
            Return CInt(Common.QueryTable("SELECT COUNT(*) FROM [PR_UserAccounts]").Rows(0)(0))
        End Function

        Public Shared Sub AddNewUserViaManualADSync(SID As String, UserID As String, FirstName As String, Surname As String, EmailAddress As String, UserPrincipalName As String, pwdLastSet As Object, maxPwdAgeInDays As Object, UserCannotChangePassword As Object, PasswordNeverExpires As Object)
            Dim passwordSet As Object = Nothing
            ' Only a real date other than Date.MinValue is stored; a missing, non-date or minimum
            ' value leaves passwordSet as Nothing.
            If IsDate(pwdLastSet) AndAlso CDate(pwdLastSet) <> Date.MinValue Then passwordSet = CDate(pwdLastSet)
            ' Val reads the leading number of maxPwdAgeInDays, e.g. "42" gives 42 and "" gives 0,
            ' then CInt; the two flags go through CBool, so "True", "False" or numbers convert.
            Common.Exec("INSERT INTO [PR_UserAccounts] (SID, UserID, FirstName, Surname, EmailAddress, UserPrincipalName, pwdLastSet, maxPwdAgeInDays, UserCannotChangePassword, PasswordNeverExpires) VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?)",
                SID, UserID.ToLower(), FirstName, Surname, EmailAddress, UserPrincipalName, passwordSet, CInt(Val(maxPwdAgeInDays)), CBool(UserCannotChangePassword), CBool(PasswordNeverExpires))
            SecurityGroup.Audit(UserID.ToLower(), "User account " & FirstName & " " & Surname & " (" & UserID.ToLower() & ") added by manual synchronization.")
        End Sub

        Public Shared Sub DeleteUserAccount(userID As String, firstName As String, surname As String)
            ' ACL rows are removed before the account row, both matched on the lower-cased ID.
            Common.Exec("DELETE FROM [PR_VerificationPoliciesACL] WHERE (UserID = ?)", userID.ToLower())
            Common.Exec("DELETE FROM [PR_UserAccounts] WHERE (UserID = ?)", userID.ToLower())
            SecurityGroup.Audit(userID.ToLower(), "User account " & firstName & " " & surname & " (" & userID.ToLower() & ") deleted: no longer in any Security Group.")
        End Sub
    End Class

    Public Class ActiveDirectory
        Public Shared Function QueryAllDomainsSortedByFQDNLength() As DataTable
            ' Clone copies only the columns and ImportRow copies each row's values, so the result
            ' lists domains longest FQDN first, e.g. sales.corp.com before corp.com.
            Dim table = Common.QueryTable("SELECT * FROM [PR_ADDomains]")
            Dim sorted = table.Clone()
            For Each row In table.Rows.Cast(Of DataRow)().OrderByDescending(Function(r) r("FQDN").ToString().Length)
                sorted.ImportRow(row)
            Next
            Return sorted
        End Function

        ' lower case "netbios\sam" of the first (longest) domain whose FQDN the DN's DC= parts end in; "" when none.
        Public Shared Function GetUsersDomainNetBIOSFromDistinguishedName(domains As DataTable, samAccountName As String, distinguishedName As String, userName As String, password As String) As String
            Dim dnFQDN = Passwordstate.ActiveDirectory.GetDomainFQDN(distinguishedName).ToLower()
            For Each row As DataRow In domains.Rows
                Dim fqdn = row("FQDN").ToString().ToLower()
                ' E.g. DN "CN=u,OU=x,DC=sales,DC=corp,DC=com" gives "sales.corp.com"; with domains
                ' sorted longest first, sales.corp.com matches before corp.com, so NetBIOS SALES
                ' and sam JDoe give "sales\jdoe". The "." before fqdn stops "xcorp.com" from
                ' matching "corp.com". With an unsorted table, the first matching ancestor domain
                ' wins instead.
                If dnFQDN = fqdn OrElse dnFQDN.EndsWith("." & fqdn) Then Return (row("ADDomainNetBIOS").ToString() & "\" & samAccountName).ToLower()
            Next
            Return ""
        End Function
    End Class

End Namespace
