Imports System.Web
Imports System.Web.Security.Membership
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO
Imports Telerik.Web.UI
Imports System.DirectoryServices.AccountManagement
Imports System.DirectoryServices
Imports System.Data.OleDb
Imports Microsoft.Win32
Imports System.Web.UI.HtmlControls
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Linq
Imports System.Security.Principal
Imports System.Security.AccessControl
Imports System.Globalization   'Required for Regional Settings


Partial Class admin_passwordresetportal_securitygroups_default
    Inherits System.Web.UI.Page



    ''' <summary>
    ''' The page object lives for one request, so these tables start empty on every postback.
    ''' ManualResynchronize rebuilds them before use.
    ''' </summary>
    Public UserAccounts_DataTable As New DataTable
    Public AllUserAccounts_DataTable As New DataTable
    Public SecurityGroupsMembership_PS_DataTable As New DataTable
    Public SecurityGroupsMembership_AD_DataTable As New DataTable
    ''' <summary>
    ''' Kept after the AD and portal member tables are released. CheckChangedForUserFields matches
    ''' against it by SID.
    ''' </summary>
    Public SecurityGroupsMembership_AD_Combined_DataTable As New DataTable
    ''' <summary>
    ''' SIDs of groups already walked during nested-group recursion. It needs its ObjectSID column,
    ''' which Page_Load adds on every request.
    ''' </summary>
    Public SecurityGroupProcessed As New DataTable
    Public boolLicenseRestrictionEmailSent As Boolean = False

    Public WindowsSyncUserID As String = ""
    Public WindowsSyncPassword As String = ""


    ' ##################################################################################################################################################
    ' Please Note: The Security Group membership data is held in two dataTables - the one with the PS_ prefix refers to the data returned from Passwordstate,
    '              while the one with AD_ prefix is data returned from The Active Directory Domain Controller that is being queried
    ' ##################################################################################################################################################


    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        ' First load only: session check, styling, saved grid layout, then the admin role check.
        If Not Page.IsPostBack Then
            Passwordstate.Common.QuerySessionStatus(Page.Request.Url.AbsolutePath)
            litHead.Text = Environment.NewLine & Passwordstate.Common.ReturnCSSStyling

            Passwordstate.GridSetting.LoadGridSettings("PR_SecurityGroups", Session("ScreenResolution"), RadGrid1)

            ' Checks to see if accessing user has Administrative Access - bounces back to Access Denied page
            If Not Passwordstate.SecurityAdmin.QueryIfSecurityAdminRole("PR Security Groups") Then
                ' Passing True ends the response, so nothing below runs for a non-admin.
                Response.Redirect("/error/nonsecurityadmin.aspx", True)
            End If


            ' Raised to 60 minutes while on this page. Leaving through Add or finishing a manual
            ' sync restores the inactivity timeout from session.
            HttpContext.Current.Session.Timeout = 60


            ' Need to add a Column here, as it's visible for an HTTP Context, which must be used for Privileged Account Credentials
            SecurityGroupProcessed.Columns.Add("ObjectSID")


            ' Fix for Support Ticket 10717
            PasswordResetPortal.SystemSetting.QuerySystemSettingsSessionVariables()


            ' On a passive node the page is read-only. Layout actions and Add are disabled here,
            ' and Sync and Delete are disabled per row in RadGrid1_ItemDataBound.
            If Session("PassiveNode") = True Then
                GridActionsComboBox.Enabled = False

                AddADSGButton.Enabled = False
                ' Clearing OnClientClick stops the client script from still running on the
                ' disabled link.
                AddADSGButton.OnClientClick = Nothing
                AddADSGButton.CssClass = "stLink_Disabled"
            End If
        Else
            SecurityGroupProcessed.Columns.Add("ObjectSID")
        End If
    End Sub


    Sub QueryPrivilegedAccountCredentials(ByVal PrivilegedAccountID As String)
        Dim tmpDataTable As New DataTable
        Dim tmpDataRow As DataRow


        tmpDataTable = PasswordResetPortal.PrivilegedAccount.QueryPrivilegedAccount(PrivilegedAccountID, "")


        For Each tmpDataRow In tmpDataTable.Rows
            Session("PrivilegedAccountUserName") = tmpDataRow("UserName").ToString
            Session("PrivilegedAccountPassword") = tmpDataRow("Password").ToString
        Next

        tmpDataTable.Dispose()
    End Sub


    Protected Sub AddADSGButton_Click(sender As Object, e As EventArgs) Handles AddADSGButton.Click
        HttpContext.Current.Session.Timeout = HttpContext.Current.Session("InactivityTimeout")
        Response.Redirect("addgroup.aspx")
    End Sub


    ''' <summary>
    ''' The menu item value holds eight fields joined by ¿, in the order built in
    ''' RadGrid1_ItemDataBound: 0 group ID, 1 name, 2 NetBIOS domain, 3 ObjectSID, 4 FQDN, 5
    ''' privileged account ID, 6 ADDomainLDAP, 7 domain controller FQDN.
    ''' </summary>
    Protected Sub RadMenu1_ItemClick(sender As Object, e As Telerik.Web.UI.RadMenuEventArgs)    ' Processes the row menu: View Members, Manual Synchronization and Delete
        Dim value As String = e.Item.Value

        Dim delimiter As Char() = {"¿"c}

        Dim tmpArray As String() = value.Split(delimiter)
        ' Stored before the action is chosen, so View Members reaches its page with these values
        ' in session.
        Session("SecurityGroupID") = tmpArray(0)
        Session("SecurityGroupName") = tmpArray(1)
        Session("ADSecurityGroup") = tmpArray(2)


        Select Case e.Item.Text
            Case "View Members"
                Response.Redirect("viewmembers.aspx")

            Case "Manual Synchronization"
                ' Runs ManualResynchronize with arguments in signature order, not array order: element
                ' 7 (domain controller FQDN) goes in sixth and element 5 (privileged account ID) goes
                ' in seventh.
                ManualResynchronize(tmpArray(0), tmpArray(1), tmpArray(2), tmpArray(3), tmpArray(4), tmpArray(7), tmpArray(5), tmpArray(6))
                ' Rebinding shows the new ADSyncTime.
                RadGrid1.Rebind()
                HttpContext.Current.Session.Timeout = HttpContext.Current.Session("InactivityTimeout")

                ScriptManager.RegisterStartupScript(Me, Me.GetType(), "RunJavascript", "syncProcessComplete();", True)


            Case "Delete"
                PasswordResetPortal.SecurityGroup.DeleteSecurityGroup(tmpArray(0), tmpArray(1))
                RadGrid1.Rebind()

        End Select
    End Sub


    Protected Sub RadGrid1_ItemDataBound(ByVal sender As Object, ByVal e As Telerik.Web.UI.GridItemEventArgs) Handles RadGrid1.ItemDataBound
        If TypeOf e.Item Is Telerik.Web.UI.GridDataItem Then
            Dim RadMenu1 As RadMenu = DirectCast(e.Item.FindControl("RadMenu1"), RadMenu)

            Dim strSecurityGroupID, strSecurityGroupName, strADDomainNetBIOS, strPrivilegedAccountID, strADSGFQDN, strObjectSID, strADDomainLDAP, strDomainControllerFQDN As String

            ' Each key read here must be listed in the grid's DataKeyNames, or the lookup fails.
            strSecurityGroupID = e.Item.OwnerTableView.DataKeyValues(e.Item.ItemIndex)("SecurityGroupID").ToString
            strSecurityGroupName = e.Item.OwnerTableView.DataKeyValues(e.Item.ItemIndex)("SecurityGroupName").ToString
            strADDomainNetBIOS = e.Item.OwnerTableView.DataKeyValues(e.Item.ItemIndex)("ADDomainNetBIOS").ToString
            strObjectSID = e.Item.OwnerTableView.DataKeyValues(e.Item.ItemIndex)("ObjectSID").ToString
            strADSGFQDN = e.Item.OwnerTableView.DataKeyValues(e.Item.ItemIndex)("FQDN").ToString
            strPrivilegedAccountID = e.Item.OwnerTableView.DataKeyValues(e.Item.ItemIndex)("PrivilegedAccountID").ToString
            strADDomainLDAP = e.Item.OwnerTableView.DataKeyValues(e.Item.ItemIndex)("ADDomainLDAP").ToString
            strDomainControllerFQDN = e.Item.OwnerTableView.DataKeyValues(e.Item.ItemIndex)("DomainControllerFQDN").ToString


            ' No field may contain ¿, because RadMenu1_ItemClick splits on it and reads each field
            ' by its position.
            Dim strMenuItemValue As String = strSecurityGroupID & "¿" & strSecurityGroupName & "¿" & strADDomainNetBIOS & "¿" & strObjectSID & "¿" & strADSGFQDN & "¿" & strPrivilegedAccountID & "¿" & strADDomainLDAP & "¿" & strDomainControllerFQDN

            ' All three items carry the same value, and RadMenu1_ItemClick tells them apart only
            ' by item text, so these texts must match the Case labels there.
            RadMenu1.FindItemByText("Manual Synchronization").Value = strMenuItemValue
            RadMenu1.FindItemByText("Delete").Value = strMenuItemValue
            RadMenu1.FindItemByText("View Members").Value = strMenuItemValue


            If (TypeOf (e.Item) Is GridDataItem) Then
                Dim row As GridDataItem = DirectCast(e.Item, GridDataItem)
                ' This stored time is shown as "---" instead of a date.
                If (row.GetDataKeyValue("ADSyncTime") = "1900-01-01 00:00:00") Then
                    row("ADSyncTime").Text = "---"
                End If
            End If


            If Session("PassiveNode") = True Then
                RadMenu1.FindItemByText("Manual Synchronization").Enabled = False
                RadMenu1.FindItemByText("Delete").Enabled = False
            End If

        End If
    End Sub


    Protected Sub RadGrid1_ItemCommand(ByVal source As Object, ByVal e As Telerik.Web.UI.GridCommandEventArgs) Handles RadGrid1.ItemCommand
        If e.CommandName = "EditSecurityGroup" Then
            Dim Arr(), strCommandArgument As String

            ' Only the first element, the group ID, is used.
            strCommandArgument = e.CommandArgument.ToString()
            Dim delimiter As Char() = {"¿"c}
            Arr = strCommandArgument.Split(delimiter)

            Session("SecurityGroupID") = Arr(0)
            Response.Redirect("editadsg.aspx")
        End If
    End Sub


    ''' <summary>
    ''' Syncs one portal group with its directory group, matched by ObjectSID. The order is: load
    ''' credentials, load stored users, confirm the group exists (renaming it if needed), read both
    ''' member lists, add new members, remove departed members, stamp ADSyncTime, then refresh
    ''' stored user fields. An exception at any step is logged and the remaining steps are skipped.
    ''' </summary>
    Sub ManualResynchronize(ByVal SecurityGroupID As Integer, ByVal SecurityGroupName As String, ByVal ADDomainNetBIOS As String, ByVal ObjectSID As String, ByVal FQDN As String, ByVal DomainControllerFQDN As String, ByVal PrivilegedAccountID As String, ByVal ADDomainLDAP As String)
        Dim blnSecurityGroupQueried As Boolean


        blnSecurityGroupQueried = False

        ' Must run before SecurityGroupExists and QuerySecurityGroupsMembership_AD, which read the
        ' privileged credentials from session. If no row comes back, the session keeps whatever
        ' values it held before.
        QueryPrivilegedAccountCredentials(PrivilegedAccountID)


        ' Querying OTP Defaults here, so that any changes to the OTP resets the flag
        PasswordResetPortal.VerificationPolicy.QueryOTPDefaults()   ' Checking to see if Verification Policy has changed


        Try
            ' Query all User Accounts within previously associated security groups
            UserAccounts_DataTable = New DataTable
            UserAccounts_DataTable.Columns.Add("SID")
            UserAccounts_DataTable.Columns.Add("UserID")
            UserAccounts_DataTable.Columns.Add("FirstName")
            UserAccounts_DataTable.Columns.Add("Surname")
            UserAccounts_DataTable.Columns.Add("EmailAddress")
            UserAccounts_DataTable.Columns.Add("UserPrincipalName")
            UserAccounts_DataTable.Columns.Add("FQDN")
            UserAccounts_DataTable.Columns.Add("ADDomainLDAP")
            UserAccounts_DataTable.Columns.Add("PrivilegedAccountUserName")
            UserAccounts_DataTable.Columns.Add("PrivilegedAccountPassword")
            UserAccounts_DataTable.Columns.Add("pwdLastSet")
            UserAccounts_DataTable.Columns.Add("maxPwdAgeInDays")
            UserAccounts_DataTable.Columns.Add("UserCannotChangePassword")
            UserAccounts_DataTable.Columns.Add("PasswordNeverExpires")

            ' Users already in this group. ProcessNewUsersInADSecurityGroup appends accounts it
            ' creates, so the field check at the end also covers them.
            UserAccounts_DataTable = QueryUserAccounts(CStr(SecurityGroupID))


            ' Query all User Accounts, no Security Group ID is being passed in
            AllUserAccounts_DataTable = QueryUserAccounts("")


            ' Create the backing tables for holding the security group membership data from Password State and Active Directory
            SecurityGroupsMembership_AD_Combined_DataTable = New DataTable
            SecurityGroupsMembership_AD_Combined_DataTable.Columns.Add("SecurityGroupName")
            SecurityGroupsMembership_AD_Combined_DataTable.Columns.Add("ObjectSID")
            SecurityGroupsMembership_AD_Combined_DataTable.Columns.Add("UserID")
            SecurityGroupsMembership_AD_Combined_DataTable.Columns.Add("FirstName")
            SecurityGroupsMembership_AD_Combined_DataTable.Columns.Add("Surname")
            SecurityGroupsMembership_AD_Combined_DataTable.Columns.Add("EmailAddress")
            SecurityGroupsMembership_AD_Combined_DataTable.Columns.Add("UserPrincipalName")
            SecurityGroupsMembership_AD_Combined_DataTable.Columns.Add("SID")
            SecurityGroupsMembership_AD_Combined_DataTable.Columns.Add("pwdLastSet")
            SecurityGroupsMembership_AD_Combined_DataTable.Columns.Add("maxPwdAgeInDays")
            SecurityGroupsMembership_AD_Combined_DataTable.Columns.Add("UserCannotChangePassword")
            SecurityGroupsMembership_AD_Combined_DataTable.Columns.Add("PasswordNeverExpires")


            ' Work out which server to query
            Dim strFQDN As String = ""

            ' A configured domain controller takes priority over the domain FQDN.
            ' ReturnDomainMaxPwdAgeInDays and QuerySecurityGroupsMembership_AD follow the same
            ' rule.
            If DomainControllerFQDN = "" Then
                strFQDN = FQDN
            Else
                strFQDN = DomainControllerFQDN
            End If


            ' Check to see if the Security Group specified exists
            Dim intSecurityGroupExists As Integer = SecurityGroupExists(SecurityGroupName, ADDomainNetBIOS, ObjectSID, strFQDN, ADDomainLDAP, Session("PrivilegedAccountUserName").ToString, Session("PrivilegedAccountPassword").ToString)

            ' Returns 1 when the SID is found. On 0 nothing is synced and ADSyncTime is left
            ' unchanged. On a directory error, SecurityGroupExists redirects instead of returning.
            If intSecurityGroupExists > 0 Then
                '
                ' The security group specified was found in Active Directory, so we continue with the synchronization of the Source AD Group and the existing Security Group
                '                                

                ' Resetting back to a new DataTable here, so it doesn't start with data from any previous Security Groups it may have processed
                SecurityGroupsMembership_PS_DataTable = New DataTable
                SecurityGroupsMembership_PS_DataTable.Columns.Add("SGMID")
                SecurityGroupsMembership_PS_DataTable.Columns.Add("SecurityGroupID")
                SecurityGroupsMembership_PS_DataTable.Columns.Add("UserID")
                SecurityGroupsMembership_PS_DataTable.Columns.Add("FirstName")
                SecurityGroupsMembership_PS_DataTable.Columns.Add("Surname")
                SecurityGroupsMembership_PS_DataTable.Columns.Add("UserName")
                SecurityGroupsMembership_PS_DataTable.Columns.Add("EmailAddress")
                SecurityGroupsMembership_PS_DataTable.Columns.Add("SID")
                SecurityGroupsMembership_PS_DataTable.Columns.Add("pwdLastSet")
                SecurityGroupsMembership_PS_DataTable.Columns.Add("maxPwdAgeInDays")
                SecurityGroupsMembership_PS_DataTable.Columns.Add("UserCannotChangePassword")
                SecurityGroupsMembership_PS_DataTable.Columns.Add("PasswordNeverExpires")

                ' Resetting back to a new DataTable here, so it doesn't start with data from any previous Security Groups it may have processed
                SecurityGroupsMembership_AD_DataTable = New DataTable
                SecurityGroupsMembership_AD_DataTable.Columns.Add("SecurityGroupName")
                SecurityGroupsMembership_AD_DataTable.Columns.Add("ObjectSID")
                SecurityGroupsMembership_AD_DataTable.Columns.Add("UserID")
                SecurityGroupsMembership_AD_DataTable.Columns.Add("FirstName")
                SecurityGroupsMembership_AD_DataTable.Columns.Add("Surname")
                SecurityGroupsMembership_AD_DataTable.Columns.Add("EmailAddress")
                SecurityGroupsMembership_AD_DataTable.Columns.Add("UserPrincipalName")
                SecurityGroupsMembership_AD_DataTable.Columns.Add("SID")
                SecurityGroupsMembership_AD_DataTable.Columns.Add("pwdLastSet")
                SecurityGroupsMembership_AD_DataTable.Columns.Add("maxPwdAgeInDays")
                SecurityGroupsMembership_AD_DataTable.Columns.Add("UserCannotChangePassword")
                SecurityGroupsMembership_AD_DataTable.Columns.Add("PasswordNeverExpires")


                ' First we are querying all of the users currently within the Security Group in Passwordstate - the table will then be updated to include those found in AD
                SecurityGroupsMembership_PS_DataTable = QuerySecurityGroupsMembership_PS(SecurityGroupID)


                ' Seeds the visited list with this group's SID, so a nested group that contains
                ' this group again is not walked a second time.
                SecurityGroupProcessed.Rows.Add(ObjectSID)


                ' We are now querying all of the users currently within the Security Group in AD - this table will be updated to include those found in Passwordstate - If the security group is found within AD
                blnSecurityGroupQueried = QuerySecurityGroupsMembership_AD(SecurityGroupID, SecurityGroupName, FQDN, DomainControllerFQDN, ObjectSID)

                ' False means the directory read threw partway through. Adds and removals are then
                ' skipped, so an incomplete member list cannot remove users.
                If blnSecurityGroupQueried Then

                    ' Copied before the AD table is released below. CheckChangedForUserFields
                    ' reads only this combined copy.
                    For Each adRow In SecurityGroupsMembership_AD_DataTable.Rows
                        SecurityGroupsMembership_AD_Combined_DataTable.Rows.Add(adRow("SecurityGroupName").ToString(), adRow("ObjectSID").ToString(), adRow("UserID").ToString(), adRow("FirstName").ToString(), adRow("Surname").ToString(), adRow("EmailAddress").ToString(), adRow("UserPrincipalName").ToString(), adRow("SID").ToString(), adRow("pwdLastSet"), adRow("maxPwdAgeInDays"), adRow("UserCannotChangePassword"), adRow("PasswordNeverExpires"))
                    Next


                    ' Process all Users existing In AD Security Group but that are not members of the security group in Passwordstate
                    ProcessNewUsersInADSecurityGroup(SecurityGroupID, SecurityGroupName, ADDomainNetBIOS, ObjectSID)


                    ' Process all Users that no longer exist within the AD Security Group, but do exist in the Passwordstate Security Group - therefore need to be deleted
                    ProcessUsersDontExistInADSecurityGroup(SecurityGroupID, SecurityGroupName, ADDomainNetBIOS, ObjectSID)
                End If

                ' Set the ADSyncTime to the current datetime
                UpdateADSyncTime(SecurityGroupID)

                SecurityGroupsMembership_PS_DataTable.Clear()
                SecurityGroupsMembership_PS_DataTable.Dispose()
                SecurityGroupsMembership_PS_DataTable = Nothing

                SecurityGroupsMembership_AD_DataTable.Clear()
                SecurityGroupsMembership_AD_DataTable.Dispose()
                SecurityGroupsMembership_AD_DataTable = Nothing

            ElseIf intSecurityGroupExists = 0 Then
                ' The Security Group specified was not found in Active Directory

            End If


            ' The field refresh runs only after a member read that did not fail. Users with no row
            ' in the directory data are left untouched.
            If blnSecurityGroupQueried Then
                ' This ensures we only process the UserAccounts_DataTable if we processed the Security Group without any query errors
                For Each userRow As DataRow In UserAccounts_DataTable.Rows
                    ' Need to check attributes of existing user accounts here and then alter if required.
                    CheckChangedForUserFields(userRow("SID").ToString(), userRow("UserID").ToString(), userRow("FirstName").ToString(), userRow("Surname").ToString(), userRow("EmailAddress").ToString(), userRow("pwdLastSet"), userRow("maxPwdAgeInDays"), userRow("UserCannotChangePassword"), userRow("PasswordNeverExpires"), userRow("UserPrincipalName").ToString())
                Next
            End If


            UserAccounts_DataTable.Clear()
            UserAccounts_DataTable.Dispose()
            UserAccounts_DataTable = Nothing

            AllUserAccounts_DataTable.Clear()
            AllUserAccounts_DataTable.Dispose()
            AllUserAccounts_DataTable = Nothing

            SecurityGroupsMembership_AD_Combined_DataTable.Clear()
            SecurityGroupsMembership_AD_Combined_DataTable.Dispose()
            SecurityGroupsMembership_AD_Combined_DataTable = Nothing

        Catch ex As Exception
            HttpContext.Current.Session("ErrorCode") = ex.Message
            HttpContext.Current.Session("stacktrace") = ex.StackTrace

            Passwordstate.Common.AddDebugInfoData("General Error", "Error Code = " & ex.Message & ", StackTrace = " & ex.StackTrace, "Error")

            Exit Sub
        End Try

    End Sub


    ''' <summary>
    ''' An empty SecurityGroupID returns users from every group. Otherwise only members of that
    ''' group are returned. Inner joins leave out any user whose domain or privileged account row
    ''' has no match, and, from all groups, a UserID with no backslash (no NetBIOS domain part).
    ''' </summary>
    Function QueryUserAccounts(ByVal SecurityGroupID As String) As DataTable
        ' Depending on the parameter passed, this function returns all users either in all security groups, or only in a specific one
        Dim strSQL As String
        strSQL = ""

        Dim tmpDataTable As New DataTable

        tmpDataTable.Columns.Add("SID")
        tmpDataTable.Columns.Add("UserID")
        tmpDataTable.Columns.Add("FirstName")
        tmpDataTable.Columns.Add("Surname")
        tmpDataTable.Columns.Add("EmailAddress")
        tmpDataTable.Columns.Add("UserPrincipalName")
        tmpDataTable.Columns.Add("FQDN")
        tmpDataTable.Columns.Add("ADDomainLDAP")
        tmpDataTable.Columns.Add("PrivilegedAccountUserName")
        tmpDataTable.Columns.Add("PrivilegedAccountPassword")
        tmpDataTable.Columns.Add("pwdLastSet")
        tmpDataTable.Columns.Add("maxPwdAgeInDays")
        tmpDataTable.Columns.Add("UserCannotChangePassword")
        tmpDataTable.Columns.Add("PasswordNeverExpires")


        Using connection As New OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            connection.Open()


            '
            ' We are only quering for user accounts that have a password reset policy
            '

            If SecurityGroupID <> "" Then
                strSQL = "SELECT PR_UserAccounts.SID, PR_UserAccounts.UserID, PR_UserAccounts.FirstName, PR_UserAccounts.Surname, PR_UserAccounts.EmailAddress, PR_UserAccounts.UserPrincipalName, PR_UserAccounts.pwdLastSet, PR_UserAccounts.maxPwdAgeInDays, PR_UserAccounts.UserCannotChangePassword, PR_UserAccounts.PasswordNeverExpires, PR_ADDomains.FQDN, PR_ADDomains.ADDomainLDAP, PR_PrivilegedAccounts.UserName, PR_PrivilegedAccounts.Password "
                strSQL = strSQL & "FROM [PR_UserAccounts] "
                strSQL = strSQL & "INNER JOIN [PR_SecurityGroupsMembership] ON PR_SecurityGroupsMembership.UserID = PR_UserAccounts.UserID "
                strSQL = strSQL & "INNER JOIN [PR_SecurityGroups] ON PR_SecurityGroups.SecurityGroupID = PR_SecurityGroupsMembership.SecurityGroupID "
                strSQL = strSQL & "INNER JOIN [PR_ADDomains] ON PR_ADDomains.ADDomainNetBIOS = PR_SecurityGroups.ADDomainNetBIOS "
                strSQL = strSQL & "INNER JOIN [PR_PrivilegedAccounts] ON PR_PrivilegedAccounts.PrivilegedAccountID = PR_ADDomains.PrivilegedAccountID "
                strSQL = strSQL & "WHERE (PR_SecurityGroupsMembership.SecurityGroupID = ?)"
            Else
                strSQL = "SELECT SID, UserID, FirstName, Surname, EmailAddress, UserPrincipalName, pwdLastSet, maxPwdAgeInDays, UserCannotChangePassword, PasswordNeverExpires, SUBSTRING(UserID, 1, (NULLIF(CHARINDEX('\', UserID), 0) - 1)) AS PR_ADDomainNetBIOS, PR_ADDomains.FQDN, PR_ADDomains.ADDomainLDAP, PR_PrivilegedAccounts.UserName, PR_PrivilegedAccounts.Password "
                strSQL = strSQL & "FROM [PR_UserAccounts] "
                strSQL = strSQL & "INNER JOIN [PR_ADDomains] ON PR_ADDomains.ADDomainNetBIOS = SUBSTRING(UserID, 1, (NULLIF(CHARINDEX('\', UserID), 0) - 1)) "
                strSQL = strSQL & "INNER JOIN [PR_PrivilegedAccounts] ON PR_PrivilegedAccounts.PrivilegedAccountID = PR_ADDomains.PrivilegedAccountID "
            End If


            Dim command As New OleDbCommand(strSQL, connection)

            If SecurityGroupID <> "" Then
                ' OLE DB parameters are positional: names are ignored and only the order of the ?
                ' placeholders counts. The same holds for every command in this class.
                command.Parameters.AddWithValue("SecurityGroupID", SecurityGroupID)
            End If

            Dim reader As OleDbDataReader = command.ExecuteReader

            If reader.HasRows Then
                While reader.Read()
                    ' SID and UserID are lowercased so later comparisons against directory values
                    ' line up. The privileged password is decrypted once per user row.
                    tmpDataTable.Rows.Add(reader("SID").ToLower, reader("UserID").ToLower, reader("FirstName").ToString, reader("Surname").ToString, reader("EmailAddress").ToString, reader("UserPrincipalName").ToString, reader("FQDN").ToString, reader("ADDomainLDAP").ToString, reader("UserName").ToString, Passwordstate.Crypto.AES_Decrypt(Passwordstate.Common.CheckNullByte(reader("Password"))), reader("pwdLastSet"), reader("maxPwdAgeInDays"), reader("UserCannotChangePassword"), reader("PasswordNeverExpires"))
                End While
            End If

            reader.Dispose()
            command.Dispose()
            connection.Dispose()
        End Using

        QueryUserAccounts = tmpDataTable
    End Function


    ''' <summary>
    ''' Binds over LDAPS on port 636 and searches the whole subtree for a group with this objectSID.
    ''' Returns 1 if any match, else 0. Any exception redirects to the directory error page and ends
    ''' the request.
    ''' </summary>
    Function SecurityGroupExists(ByVal SecurityGroupName As String, ByVal ADDomainNetBIOS As String, ByVal ObjectSID As String, ByVal FQDN As String, ByVal ADDomainLDAP As String, ByVal PrivilegedAccountUserName As String, ByVal PrivilegedAccountPassword As String) As Integer
        Dim intReturnValue As Integer = 0
        Dim strSecurityGroupName, strCN As String

        Try
            Dim myDirectoryEntry As New DirectoryEntry("LDAP://" & FQDN & ":636", PrivilegedAccountUserName, PrivilegedAccountPassword, AuthenticationTypes.Encryption)
            Using (myDirectoryEntry)
                Using mySearcher As New DirectorySearcher(myDirectoryEntry)

                    ' A nonzero PageSize turns on paged results, so the server's size limit does
                    ' not cut the result set short.
                    mySearcher.PageSize = 1000
                    mySearcher.SearchScope = SearchScope.Subtree

                    strSecurityGroupName = LCase(SecurityGroupName)

                    ' We use the SID filter, as the group's name may have changed
                    mySearcher.Filter = "(&(objectClass=group)(objectSID=" & ObjectSID & "))"


                    Using sr As SearchResultCollection = mySearcher.FindAll()
                        For Each result In sr
                            intReturnValue = 1

                            strCN = result.Properties("cn")(0)

                            ' The comparison ignores case. When the cn differs, every portal group
                            ' row with this ObjectSID takes the directory name.
                            If LCase(strCN) <> LCase(strSecurityGroupName) Then
                                ' Update Active Directory Security Group Name
                                '
                                ' Data Access code that will create the entry within Passwordstate
                                '
                                Dim strSQL As String = ""
                                Dim Count As Integer = 0

                                Using DBConnection As New OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                                    strSQL = "UPDATE [PR_SecurityGroups] SET SecurityGroupName = ? WHERE (ObjectSID = ?)"

                                    Dim DBCommand As New OleDbCommand(strSQL, DBConnection)
                                    DBCommand.Parameters.AddWithValue("SecurityGroupName", strCN)
                                    DBCommand.Parameters.AddWithValue("ObjectSID", ObjectSID)

                                    DBConnection.Open()

                                    Count = DBCommand.ExecuteNonQuery()

                                    DBConnection.Close()
                                    DBCommand.Dispose()
                                    DBConnection.Dispose()
                                End Using
                            End If
                        Next
                    End Using
                End Using
            End Using

        Catch ex As Exception
            HttpContext.Current.Response.Redirect("/error/adqueryerror.aspx", True)
        End Try


        SecurityGroupExists = intReturnValue
    End Function


    ''' <summary>
    ''' Returns the portal's members of one group. UserName is built as FirstName, a space, then
    ''' Surname, and is later passed to RemoveUserFromSecurityGroup. The inner join drops membership
    ''' rows with no matching user account.
    ''' </summary>
    Function QuerySecurityGroupsMembership_PS(ByVal SecurityGroupID As String) As DataTable
        ' This function returns all users in the specified security group
        Dim strSQL As String
        strSQL = ""

        Dim tmpDataTable As New DataTable

        tmpDataTable.Columns.Add("SGMID")
        tmpDataTable.Columns.Add("SecurityGroupID")
        tmpDataTable.Columns.Add("UserID")
        tmpDataTable.Columns.Add("FirstName")
        tmpDataTable.Columns.Add("Surname")
        tmpDataTable.Columns.Add("UserName")
        tmpDataTable.Columns.Add("EmailAddress")
        tmpDataTable.Columns.Add("SID")
        tmpDataTable.Columns.Add("pwdLastSet")
        tmpDataTable.Columns.Add("maxPwdAgeInDays")
        tmpDataTable.Columns.Add("UserCannotChangePassword")
        tmpDataTable.Columns.Add("PasswordNeverExpires")


        Using connection As New OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            connection.Open()

            strSQL = "SELECT PR_SecurityGroupsMembership.*, PR_UserAccounts.FirstName, PR_UserAccounts.Surname, PR_UserAccounts.EmailAddress, PR_UserAccounts.SID, PR_UserAccounts.pwdLastSet, PR_UserAccounts.maxPwdAgeInDays, PR_UserAccounts.UserCannotChangePassword, PR_UserAccounts.PasswordNeverExpires  "
            strSQL = strSQL & "FROM [PR_SecurityGroupsMembership] "
            strSQL = strSQL & "INNER JOIN [PR_UserAccounts] ON PR_UserAccounts.UserID = PR_SecurityGroupsMembership.UserID "
            strSQL = strSQL & "WHERE (PR_SecurityGroupsMembership.SecurityGroupID = ?)"

            Dim command As New OleDbCommand(strSQL, connection)
            command.Parameters.AddWithValue("SecurityGroupID", SecurityGroupID)

            Dim reader As OleDbDataReader = command.ExecuteReader

            If reader.HasRows Then
                While reader.Read()
                    tmpDataTable.Rows.Add(reader("SGMID"), reader("SecurityGroupID").ToString, reader("UserID").ToString, reader("FirstName").ToString, reader("Surname").ToString, reader("FirstName").ToString & " " & reader("Surname").ToString, reader("EmailAddress").ToString, reader("SID").ToString, reader("pwdLastSet"), reader("maxPwdAgeInDays"), reader("UserCannotChangePassword"), reader("PasswordNeverExpires"))
                End While
            End If

            reader.Dispose()
            command.Dispose()
            connection.Dispose()
        End Using


        ' Passing back the results from the query
        QuerySecurityGroupsMembership_PS = tmpDataTable
    End Function


    ''' <summary>
    ''' maxPwdAge is stored as a negative count of 100-nanosecond intervals, read here through
    ''' HighPart and LowPart. Dividing by -864000000000 (intervals per day) gives days; for example
    ''' -36288000000000 gives 42. A value of 0 gives 0. Exceptions propagate to the caller's Try.
    ''' </summary>
    Function ReturnDomainMaxPwdAgeInDays(ByVal FQDN As String, ByVal DomainControllerFQDN As String, ByVal PrivilegedAccountUserName As String, ByVal PrivilegedAccountPassword As String) As Integer
        ' Used to calculate the number of days passwords are set to expire in, as AD uses some obscure number
        Dim objMaxPasswordAge As Object
        Dim DaysTilExpire As Int32
        Dim tmpfqdn As String

        DaysTilExpire = 42
        tmpfqdn = ""

        If DomainControllerFQDN = "" Then
            tmpfqdn = FQDN
        Else
            tmpfqdn = DomainControllerFQDN
        End If

        Dim myDirectoryEntry As DirectoryEntry = New DirectoryEntry("LDAP://" & tmpfqdn & ":636", PrivilegedAccountUserName, PrivilegedAccountPassword)

        objMaxPasswordAge = myDirectoryEntry.Properties("maxPwdAge").Value


        ' Some weird conversion crap going on here
        ' http://support.microsoft.com/kb/906305
        DaysTilExpire = CInt(CDbl(objMaxPasswordAge.HighPart * (2 ^ 32) + objMaxPasswordAge.LowPart) / -TimeSpan.TicksPerDay)
        myDirectoryEntry.Dispose()

        ReturnDomainMaxPwdAgeInDays = DaysTilExpire
    End Function


    ''' <summary>
    ''' Fills the class-level SecurityGroupsMembership_AD_DataTable with user members and recurses
    ''' into nested groups. Returns True when this level and every nested group it walks finish
    ''' without an exception, including when the group is not found. Returns False after logging an
    ''' error, here or in a nested group.
    ''' </summary>
    Function QuerySecurityGroupsMembership_AD(ByVal intSecurityGroupID As Integer, ByVal strSecurityGroup As String, ByVal FQDN As String, ByVal DomainControllerFQDN As String, ByVal ObjectSID As String) As Boolean
        Dim blnReturnValue As Boolean = False    ' This flag is used to indicate if the Security Group was queried successfully or not
        Dim blnNestedGroupsQueried As Boolean = True    ' Set to False when a nested group could not be queried
        Dim tmpDataTable As New DataTable

        ' Per-call cache mapping a PSO distinguished name to its maximum age in days, so each PSO
        ' is read once per group level. A recursive call starts with an empty cache.
        tmpDataTable.Columns.Add("PSO")
        tmpDataTable.Columns.Add("MaximumPasswordAge")

        Dim AllDomainsTable As DataTable
        Dim intDomainMaximumPasswordAge As Integer


        Try
            ' Default maximum age for members that have no fine-grained policy.
            intDomainMaximumPasswordAge = ReturnDomainMaxPwdAgeInDays(FQDN, DomainControllerFQDN, Session("PrivilegedAccountUserName").ToString, Session("PrivilegedAccountPassword").ToString)

            AllDomainsTable = PasswordResetPortal.ActiveDirectory.QueryAllDomainsSortedByFQDNLength()

            Dim strFQDN As String
            strFQDN = ""


            If DomainControllerFQDN = "" Then
                strFQDN = FQDN
            Else
                strFQDN = DomainControllerFQDN
            End If


            Dim oContext As PrincipalContext
            ' Binds to the domain root over LDAPS with Negotiate. Every directory call in this
            ' method uses the privileged account from session.
            oContext = New PrincipalContext(ContextType.Domain, strFQDN & ":636", Nothing, ContextOptions.Negotiate Or ContextOptions.SecureSocketLayer, Session("PrivilegedAccountUserName").ToString, Session("PrivilegedAccountPassword").ToString)

            Dim oGroupPrincipal As GroupPrincipal = GroupPrincipal.FindByIdentity(oContext, ObjectSID)

            If oGroupPrincipal IsNot Nothing Then
                Dim strDisplayName, ADUserID, strFirstName, strSurname, strEmailAddress, _
                    strSID, strUserPrincipalName As String

                ' GetMembers without recursion returns direct members only. Nested groups are
                ' walked by this method itself, so visited SIDs can be tracked.
                For Each oPrincipal In oGroupPrincipal.GetMembers()
                    If oPrincipal.StructuralObjectClass <> "group" Then
                        ' Looked up in the member's own context, so members from other domains are
                        ' read there. Anything not found as a user returns Nothing and is skipped.
                        Dim oUserPrincipal As UserPrincipal = UserPrincipal.FindByIdentity(oPrincipal.Context, IdentityType.DistinguishedName, oPrincipal.DistinguishedName)

                        If oUserPrincipal IsNot Nothing Then
                            strDisplayName = ""
                            strFirstName = ""
                            strSurname = ""
                            strEmailAddress = ""
                            ADUserID = ""
                            strUserPrincipalName = ""

                            If oUserPrincipal.DisplayName IsNot Nothing Then
                                strDisplayName = oUserPrincipal.DisplayName
                            End If

                            If oUserPrincipal.GivenName IsNot Nothing Then
                                strFirstName = oUserPrincipal.GivenName
                            End If

                            If oUserPrincipal.Surname IsNot Nothing Then
                                strSurname = oUserPrincipal.Surname
                            End If

                            If oUserPrincipal.EmailAddress IsNot Nothing Then
                                strEmailAddress = oUserPrincipal.EmailAddress
                            End If

                            If oUserPrincipal.UserPrincipalName IsNot Nothing Then
                                strUserPrincipalName = oUserPrincipal.UserPrincipalName
                            End If

                            strSID = oUserPrincipal.Sid.Value


                            Dim blnPSOExists As Boolean = False
                            Dim dtLastPasswordSet As DateTime = New DateTime
                            Dim intADSecurityGroupMaxPasswordAgeInDays As Double = 0.0    ' If the user account has a PSO, we need to override the default ADSecurityGroupMaxPasswordAgeInDays as we will use this to check for password expiry
                            Dim strmsDSResultantPSO As String = ""
                            Dim blnUserCannotChangePassword, blnPasswordNeverExpires As Boolean
                            blnUserCannotChangePassword = oUserPrincipal.UserCannotChangePassword
                            blnPasswordNeverExpires = oUserPrincipal.PasswordNeverExpires

                            ' When LastPasswordSet has no value, dtLastPasswordSet stays the
                            ' default DateTime (year 0001). CheckChangedForUserFields treats that
                            ' as "not set".
                            If oUserPrincipal.LastPasswordSet.HasValue Then
                                dtLastPasswordSet = oUserPrincipal.LastPasswordSet
                            End If


                            If ADUserID = "" Then
                                ADUserID = LCase(GetUsersNetBIOSDomain(FQDN) & " \ " & oUserPrincipal.SamAccountName)
                            End If


                            ' Now query the user's NetBIOS domain from its distinguished name
                            ADUserID = PasswordResetPortal.ActiveDirectory.GetUsersDomainNetBIOSFromDistinguishedName(AllDomainsTable, oUserPrincipal.SamAccountName, oPrincipal.DistinguishedName, Session("PrivilegedAccountUserName").ToString, Session("PrivilegedAccountPassword").ToString)

                            Dim boolDirectoryEntryEnabled As Boolean = True
                            Dim tmpUserEnabled As Boolean? = oUserPrincipal.Enabled

                            If LCase(tmpUserEnabled.ToString) = "true" Then
                                boolDirectoryEntryEnabled = True
                            Else : boolDirectoryEntryEnabled = False
                            End If


                            '
                            ' We are now going to query for Password Settings Objects (i.e. Fine Grained Password Policy)
                            '
                            Dim property_collection As System.DirectoryServices.ResultPropertyCollection
                            Dim property_name As String

                            ' The searcher is rooted at the user's own entry with the default
                            ' filter, so the first result is the user itself.
                            Dim objADUser_DirectoryEntry As DirectoryEntry = TryCast(oUserPrincipal.GetUnderlyingObject(), DirectoryEntry)
                            Dim objADUser_DirectorySearcher As New DirectorySearcher(objADUser_DirectoryEntry)

                            ' add the property to load
                            objADUser_DirectorySearcher.PropertiesToLoad.Add("msDS-ResultantPSO")

                            Dim objResults As SearchResultCollection = objADUser_DirectorySearcher.FindAll()

                            If objResults IsNot Nothing Then
                                If objResults.Count > 0 Then
                                    property_collection = objResults(0).Properties

                                    For Each property_name In property_collection.PropertyNames
                                        Select Case property_name
                                            ' Property names in search results come back
                                            ' lowercase, hence the lowercase Case label.
                                            Case "msds-resultantpso"
                                                blnPSOExists = True

                                                strmsDSResultantPSO = property_collection("msDS-ResultantPSO")(0).ToString
                                        End Select
                                    Next
                                End If
                                objResults.Dispose()
                            End If
                            objADUser_DirectorySearcher.Dispose()
                            '
                            ' End of querying Password Settings Objects
                            '


                            ' Now need to query how often the password has to be changed for by each of the security groups
                            If blnPSOExists Then
                                ' The first member with a given PSO reads it from the directory.
                                ' Later members with that PSO take the cached value.
                                If Passwordstate.Common.QueryValueExistsInDataTable(tmpDataTable, "PSO", strmsDSResultantPSO) = False Then
                                    Dim intPSOMaxPasswordAge As Double = 0.0

                                    ' Go and query the Password Settings Object to get the value for msDS-MaximumPasswordAge
                                    Dim objPSO_DirectoryEntry As DirectoryEntry
                                    objPSO_DirectoryEntry = New DirectoryEntry("LDAP://" & strFQDN & ":636/" & strmsDSResultantPSO, Session("PrivilegedAccountUserName").ToString, Session("PrivilegedAccountPassword").ToString)

                                    Dim PSOdirectorySearcher As DirectorySearcher
                                    PSOdirectorySearcher = New DirectorySearcher(objPSO_DirectoryEntry)

                                    PSOdirectorySearcher.Filter = "(objectClass=msDS-PasswordSettings)"
                                    PSOdirectorySearcher.SearchScope = System.DirectoryServices.SearchScope.Subtree
                                    PSOdirectorySearcher.PropertiesToLoad.AddRange(New String() {"msDS-MaximumPasswordAge"})

                                    Dim PSOResults As SearchResultCollection = PSOdirectorySearcher.FindAll()
                                    ' msDS-MaximumPasswordAge is also a negative count of
                                    ' 100-nanosecond intervals. The absolute value divided by
                                    ' intervals per day gives days; for example -51840000000000
                                    ' gives 60.
                                    Dim maxPasswordAgeInterval As Long = DirectCast(PSOResults(0).Properties("msDS-MaximumPasswordAge")(0), Long)

                                    Dim intervals As Long
                                    intervals = Math.Abs(maxPasswordAgeInterval)
                                    intPSOMaxPasswordAge = (intervals / TimeSpan.TicksPerDay)
                                    tmpDataTable.Rows.Add(strmsDSResultantPSO, intPSOMaxPasswordAge)
                                    intADSecurityGroupMaxPasswordAgeInDays = intPSOMaxPasswordAge

                                    PSOResults.Dispose()
                                    PSOdirectorySearcher.Dispose()
                                    objPSO_DirectoryEntry.Dispose()
                                Else
                                    intADSecurityGroupMaxPasswordAgeInDays = ReturnMaximumPasswordAge(tmpDataTable, strmsDSResultantPSO)
                                End If
                            Else
                                ' No fine-grained policy, so the domain default applies.
                                intADSecurityGroupMaxPasswordAgeInDays = intDomainMaximumPasswordAge
                            End If


                            If ADUserID <> "" Then
                                ' Add the users name to our temporary table
                                SecurityGroupsMembership_AD_DataTable.Rows.Add(strSecurityGroup, ObjectSID, ADUserID, strFirstName, strSurname, strEmailAddress, strUserPrincipalName, strSID, dtLastPasswordSet, intADSecurityGroupMaxPasswordAgeInDays, blnUserCannotChangePassword, blnPasswordNeverExpires)
                            End If

                            ' for some weird reason you can not just "dispose" of the DirectoryEntry when not using the Using Statement, you must set it to Nothing, otherwise you get a "Dispose cannot be called while other async operations are running" on the subsequent loops
                            objADUser_DirectoryEntry.Dispose() : objADUser_DirectoryEntry = Nothing
                            oUserPrincipal.Dispose() : oUserPrincipal = Nothing
                            strDisplayName = "" : strFirstName = "" : strSurname = "" : strEmailAddress = ""
                        End If

                    Else    ' Else is here to check if the objectClass is "Group" only, if so will call this function to go and query for members within the nested Group
                        If Not Passwordstate.Common.QueryValueExistsInDataTable(SecurityGroupProcessed, "ObjectSID", oPrincipal.Sid.Value) Then
                            ' Add the nested group's object SID to the SecurityGroupProcessed datatable - this table will be used when recursing through NESTED group object so that any further recursion will not query the same Group with a last more than once, as this will result in an Infinite Loop
                            SecurityGroupProcessed.Rows.Add(oPrincipal.Sid.Value)

                            FQDN = Passwordstate.ActiveDirectory.GetDomainFQDN(oPrincipal.DistinguishedName)

                            ' And now we need to recurse - a nested group that fails to be queried fails this group too
                            If Not QuerySecurityGroupsMembership_AD(intSecurityGroupID, oPrincipal.Name, FQDN, DomainControllerFQDN, oPrincipal.Sid.Value) Then blnNestedGroupsQueried = False
                        End If
                    End If
                Next

            End If

            oContext.Dispose()
            oContext = Nothing

            AllDomainsTable.Clear()
            AllDomainsTable.Dispose()
            AllDomainsTable = Nothing

            tmpDataTable.Clear()
            tmpDataTable.Dispose()
            tmpDataTable = Nothing

            blnReturnValue = blnNestedGroupsQueried
            QuerySecurityGroupsMembership_AD = blnReturnValue

        Catch ex As Exception
            HttpContext.Current.Session("ErrorCode") = ex.Message
            HttpContext.Current.Session("stacktrace") = ex.StackTrace

            Dim tmpErrorMessage As String = ""

            ' This directory message is reworded to point at the privileges of the domain's
            ' privileged account.
            If ex.Message.Contains("The specified directory service attribute or value does not exist") Then
                tmpErrorMessage = "It appears the Privileged Account Credential for the domain may not have sufficient privileges to query one or more user accounts in the Security Group '" & strSecurityGroup & "'."

            Else : tmpErrorMessage = ex.Message
            End If

            ' Adding this error to the Debug Information page
            Passwordstate.Common.AddDebugInfoDataNoRedirect("General Error", "Error Code = " & tmpErrorMessage & ", StackTrace = " & ex.StackTrace, "Error")

            QuerySecurityGroupsMembership_AD = blnReturnValue    ' Only return False when there was an error
        End Try

    End Function


    ''' <summary>
    ''' Looks up a cached PSO age in days. Returns 42 when the PSO is not in the table.
    ''' </summary>
    Function ReturnMaximumPasswordAge(ByVal dataTable As DataTable, ByVal PSO As String) As Integer
        Dim intMaxPasswordAge As Integer = 42

        For Each tmpRow As DataRow In dataTable.Rows
            If PSO = tmpRow("PSO").ToString Then
                ReturnMaximumPasswordAge = tmpRow("MaximumPasswordAge").ToString()
                Exit Function
            End If
        Next

        ReturnMaximumPasswordAge = intMaxPasswordAge
    End Function


    ''' <summary>
    ''' Handles each directory member by SID in one of three ways. Already a member: nothing to do.
    ''' Account exists but not in this group: add the membership. No account: create it and add the
    ''' membership, within the licence limit.
    ''' </summary>
    Sub ProcessNewUsersInADSecurityGroup(ByVal intSecurityGroupID As Integer, ByVal strSecurityGroup As String, ByVal strDomainName As String, ByVal ObjectSID As String)
        ' In this function, we are enumerating through all the users in the AD Security Group and then checking to see if these User Accounts exist within Passwordstate
        ' If they do not exist then we add them, and if they do exist then we update a ArrayList that also gets processed, that lists user accounts that don't actually exist in the AD Security Group so thay can be removed from Passwordstate
        Dim blnSuccess As Boolean = True
        Dim intNumberOfUserAccountsLicensed, intNumberOfUsersCurrentlyCreated As Integer

        ' Both counts are read once per sync and the running count is kept locally.
        intNumberOfUserAccountsLicensed = PasswordResetPortal.License.QueryNumberOfLicenses()
        intNumberOfUsersCurrentlyCreated = PasswordResetPortal.User.QueryNumberOfUsers()


        For Each tmpDataRow As DataRow In SecurityGroupsMembership_AD_DataTable.Rows
            ' We first check, to see if the User Account aleady exists in the Security Group being processed
            If CheckIfUserIDIn_SecurityGroupsMembership_PS_DataTable(tmpDataRow("SID").ToString) Then
                ' The User Account is already a member of this Security Group and so we do not need to do anyting - we no not remove this user account at a later stage

                ' Check firstname, surname or emailaddress etc..


            ElseIf CheckIfUserIDIn_AllUserAccounts_DataTable(tmpDataRow("SID").ToString) Then
                ' The User Account is aleady created in Passwordstate, so we just need to add this user account to the specifed Security Group

                ' Add user account to the security group
                PasswordResetPortal.SecurityGroup.AddUserToSecurityGroup(intSecurityGroupID, strSecurityGroup, tmpDataRow("FirstName").ToString & " " & tmpDataRow("Surname").ToString, tmpDataRow("UserID").ToString)

            Else
                ' We now need to add this user account to Passwordstate

                ' Before we do, just check to see if the License count has been exceeded or not
                ' Increment the count of users created
                intNumberOfUsersCurrentlyCreated = intNumberOfUsersCurrentlyCreated + 1

                ' Then compare the number of users created alongside those licensed, and also need to check for an unlimted (0) or trial Key (-1) license
                If intNumberOfUserAccountsLicensed = 0 Or intNumberOfUserAccountsLicensed = -1 Or intNumberOfUsersCurrentlyCreated <= intNumberOfUserAccountsLicensed Then
                    ' We are OK to add the user account because we are licensed for more user accounts

                    PasswordResetPortal.User.AddNewUserViaManualADSync(tmpDataRow("SID").ToString, tmpDataRow("UserID").ToString, tmpDataRow("FirstName").ToString, tmpDataRow("Surname").ToString, tmpDataRow("EmailAddress").ToString, tmpDataRow("UserPrincipalName").ToString, tmpDataRow("pwdLastSet"), tmpDataRow("maxPwdAgeInDays"), tmpDataRow("UserCannotChangePassword"), tmpDataRow("PasswordNeverExpires"))


                    ' Appended so the rest of this sync treats the account as existing: the field
                    ' check covers it, and a repeat of the same SID takes the membership-only
                    ' branch. The columns left empty are not read later.
                    UserAccounts_DataTable.Rows.Add(tmpDataRow("SID").ToString, tmpDataRow("UserID").ToString, tmpDataRow("FirstName").ToString, tmpDataRow("Surname").ToString, tmpDataRow("EmailAddress").ToString, tmpDataRow("UserPrincipalName").ToString, "", "", "", "", tmpDataRow("pwdLastSet"), tmpDataRow("maxPwdAgeInDays"), tmpDataRow("UserCannotChangePassword"), tmpDataRow("PasswordNeverExpires"))
                    UserAccounts_DataTable.AcceptChanges()

                    AllUserAccounts_DataTable.Rows.Add(tmpDataRow("SID").ToString, tmpDataRow("UserID").ToString, tmpDataRow("FirstName").ToString, tmpDataRow("Surname").ToString, tmpDataRow("EmailAddress").ToString, tmpDataRow("UserPrincipalName").ToString, "", "", "", "", tmpDataRow("pwdLastSet"), tmpDataRow("maxPwdAgeInDays"), tmpDataRow("UserCannotChangePassword"), tmpDataRow("PasswordNeverExpires"))
                    AllUserAccounts_DataTable.AcceptChanges()


                    ' Add user account to the security group
                    PasswordResetPortal.SecurityGroup.AddUserToSecurityGroup(intSecurityGroupID, strSecurityGroup, tmpDataRow("FirstName").ToString & " " & tmpDataRow("Surname").ToString, tmpDataRow("UserID").ToString)

                Else
                    blnSuccess = False
                End If

            End If
        Next


        ' One alert per sync, shown after every member has been handled.
        If Not blnSuccess Then
            ' Write alert to the screen to indicate that not all user accounts where added due to Licensing Restrictions
            RadAjaxManager1.Alert("Please note not all user accounts where added to the Security Group because of insufficient Licenses. Additional licenses can be purchased if you wish to synchronize more Active Directory user accounts.")
        End If

    End Sub


    ''' <summary>
    ''' Removes portal members whose SID is missing from the directory data. An account is deleted
    ''' only when session PR_ADNoSecurityGroups is "0" and no membership remains in any group.
    ''' </summary>
    Sub ProcessUsersDontExistInADSecurityGroup(ByVal intSecurityGroupID As Integer, ByVal strSecurityGroup As String, ByVal strDomainName As String, ByVal ObjectSID As String)
        ' In this function, we are enumerating over all the User Accounts currently in the Passwordstate Security Group to see if they exist within the AD Security Group - those that don't will be removed
        Dim strUserIDGroupName As String = ""
        Dim blnNeedsToBeDeleted As Boolean

        For Each tmpDataRow As DataRow In SecurityGroupsMembership_PS_DataTable.Rows
            ' We first check, to see if the User Account aleady exists in the Security Group being processed
            If CheckIfUserIDIn_SecurityGroupsMembership_AD_DataTable(tmpDataRow("SID").ToString) Then
                ' Can leave the user in the security group

                ' Check firstname, surname or emailaddress etc..

            Else
                ' The User Account needs to be removed from the Security Group, and if not in another security group, deleted
                PasswordResetPortal.SecurityGroup.RemoveUserFromSecurityGroup(intSecurityGroupID, strSecurityGroup, tmpDataRow("UserName").ToString, tmpDataRow("UserID").ToString)


                If Session("PR_ADNoSecurityGroups") = "0" Then
                    ' Before we go and delete the user account, need to check to see if this account is in another security group that is being managed by Passwordstate
                    blnNeedsToBeDeleted = CheckIfUserInSecurityGroups(tmpDataRow("UserID"))

                    If blnNeedsToBeDeleted = False Then
                        PasswordResetPortal.User.DeleteUserAccount(tmpDataRow("UserID").ToString, tmpDataRow("FirstName").ToString, tmpDataRow("Surname").ToString)
                    End If
                End If

            End If
        Next

    End Sub


    ''' <summary>
    ''' The parameters hold stored values. Each row found holds the directory values for the same
    ''' SID. When any field differs, all directory values are written to the user row, keyed by SID.
    ''' </summary>
    Sub CheckChangedForUserFields(ByVal SID As String, ByVal UserID As String, ByVal FirstName As String, ByVal Surname As String, ByVal EmailAddress As String, ByVal pwdLastSet As Object, ByVal maxPwdAgeInDays As String, ByVal UserCannotChangePassword As Boolean, ByVal PasswordNeverExpires As Boolean, ByVal UserPrincipalName As String)
        ' This function will check the attributes of each user is correct - just in case the user's name or email address has changed within AD
        Dim rowsSecurityGroupsMembership_AD_Combined_DataTable() As DataRow
        Dim intRowsAffected As Integer = 0
        Dim dateTimeFormat As DateTimeFormatInfo = New CultureInfo(Session("CultureInfo").ToString(), False).DateTimeFormat


        Try
            ' We only need to check for userID first, as SID will be the constant
            rowsSecurityGroupsMembership_AD_Combined_DataTable = SecurityGroupsMembership_AD_Combined_DataTable.Select("SID = '" & SID & "'")

            For Each tmpDataRow As DataRow In rowsSecurityGroupsMembership_AD_Combined_DataTable
                If tmpDataRow("UserID").ToString <> UserID Or tmpDataRow("FirstName").ToString <> FirstName Or tmpDataRow("Surname").ToString <> Surname Or tmpDataRow("EmailAddress").ToString <> EmailAddress Or tmpDataRow("pwdLastSet").ToString <> pwdLastSet.ToString Or tmpDataRow("maxPwdAgeInDays").ToString <> maxPwdAgeInDays Or tmpDataRow("UserCannotChangePassword") <> UserCannotChangePassword Or tmpDataRow("PasswordNeverExpires") <> PasswordNeverExpires Or tmpDataRow("UserPrincipalName") <> UserPrincipalName Then

                    ' We are not using an email address as a constant, because users with a Temporary account status of true don't have email addresses populated into the Passwordstate database - so we need to check to see if the email address is empty before adding it here, otherwise, if we use the email address as a constant, with an empty email address, Passwordstate will think the user details do not exist and will go and add a new users account, which fails because of dupliate SID
                    Using DBConnection As New OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                        Dim strSQL As String = "UPDATE [PR_UserAccounts] SET UserID = ?, FirstName = ?, Surname = ?, EmailAddress = ?, pwdLastSet = ?, maxPwdAgeInDays = ?, UserCannotChangePassword = ?, PasswordNeverExpires = ?, UserPrincipalName = ? WHERE SID = ?"
                        Dim DBCommand As New OleDbCommand(strSQL, DBConnection)

                        DBCommand.Parameters.AddWithValue("UserID", LCase(tmpDataRow("UserID").ToString))    ' This is the new value from AD
                        DBCommand.Parameters.AddWithValue("FirstName", tmpDataRow("FirstName").ToString)    ' This is the new value from AD
                        DBCommand.Parameters.AddWithValue("Surname", tmpDataRow("Surname").ToString)    ' This is the new value from AD

                        ' An empty directory e-mail keeps the stored address, per the note above.
                        ' UserPrincipalName is handled the same way below.
                        If tmpDataRow("EmailAddress").ToString = "" Then
                            DBCommand.Parameters.AddWithValue("EmailAddress", EmailAddress)    ' This is the new value from AD
                        Else : DBCommand.Parameters.AddWithValue("EmailAddress", tmpDataRow("EmailAddress").ToString)    ' This is the new value from AD
                        End If


                        '
                        ' Here we are going to check when the next password expiry date for the user account is, that way, with the scheduled job that manages password resets, we won't try and process users that don't have a password reset policy that has expired
                        '   And if the UserCannotChangePassword, PasswordNeverExpires,  are set to True, no need to calculate maxpwdagedays either
                        '
                        Dim datePasswordNextExpiry As New DateTime
                        Dim intNumberOfDaysToPasswordExpiry As Integer = 0
                        Dim blnIspwdLastSetSet As Boolean = False
                        Dim maxpwdAgeInDaysTmp As Integer = tmpDataRow("maxPwdAgeInDays").ToString    ' have seen issues with value being > than datatype


                        ' Values above 100000 become 0. The computed expiry then falls on or
                        ' before now, which takes the no-expiry branch.
                        If maxpwdAgeInDaysTmp > 100000 Then
                            maxpwdAgeInDaysTmp = 0
                        End If


                        ' These text tests catch an empty value and the default DateTime as it
                        ' prints. They depend on how the current culture formats dates.
                        If tmpDataRow("pwdLastSet").ToString = "" Or tmpDataRow("pwdLastSet").ToString.ToLower = "12:00:00 am" Or tmpDataRow("pwdLastSet").ToString.Contains("0001") Then
                            ' No reset date set, so password will expire immediately

                            blnIspwdLastSetSet = False
                        ElseIf IsDate(tmpDataRow("pwdLastSet").ToString) Then
                            blnIspwdLastSetSet = True


                            Dim tmpDate As New DateTime
                            tmpDate = Convert.ToDateTime(tmpDataRow("pwdLastSet"))

                            datePasswordNextExpiry = tmpDate.AddDays(maxpwdAgeInDaysTmp)
                            ' Fractional days are rounded when assigned to an Integer. For
                            ' example, a password set 10 days ago with a 42-day maximum gives an
                            ' expiry 32 days ahead.
                            intNumberOfDaysToPasswordExpiry = (datePasswordNextExpiry - Passwordstate.Common.GetCurrentDateTime).TotalDays

                        Else
                            blnIspwdLastSetSet = False
                        End If


                        ' NULL and "0" are stored when the password has no set date, cannot be
                        ' changed, never expires, or is already past its expiry.
                        If Not blnIspwdLastSetSet Or tmpDataRow("UserCannotChangePassword").ToString = "True" Or tmpDataRow("PasswordNeverExpires").ToString = "True" Or intNumberOfDaysToPasswordExpiry <= 0 Then
                            ' This can happen due to the underlying Active Directory Domain maxPwdAge attribute is set to 0 which makes the password never expire, or the UserCannotChangePassword or PasswordNeverExpires attributes are set to True

                            DBCommand.Parameters.AddWithValue("pwdLastSet", Nothing)   ' This is the new value from AD
                            DBCommand.Parameters.AddWithValue("maxPwdAgeInDays", "0")   ' This is the new value from AD
                        Else
                            ' The parsed value has an unspecified Kind, which ToLocalTime treats
                            ' as UTC, so the stored date is in server local time.
                            DBCommand.Parameters.AddWithValue("pwdLastSet", Convert.ToDateTime(tmpDataRow("pwdLastSet")).ToLocalTime)   ' This is the new value from AD
                            DBCommand.Parameters.AddWithValue("maxPwdAgeInDays", maxpwdAgeInDaysTmp)    ' This is the new value from AD
                        End If

                        DBCommand.Parameters.AddWithValue("UserCannotChangePassword", tmpDataRow("UserCannotChangePassword"))    ' This is the new value from AD
                        DBCommand.Parameters.AddWithValue("PasswordNeverExpires", tmpDataRow("PasswordNeverExpires"))    ' This is the new value from AD

                        If tmpDataRow("UserPrincipalName").ToString = "" Then
                            DBCommand.Parameters.AddWithValue("UserPrincipalName", UserPrincipalName)    ' This is the new value from AD
                        Else : DBCommand.Parameters.AddWithValue("UserPrincipalName", tmpDataRow("UserPrincipalName").ToString)    ' This is the new value from AD
                        End If

                        ' SID goes last to match the WHERE placeholder.
                        DBCommand.Parameters.AddWithValue("SID", SID)


                        DBConnection.Open()

                        intRowsAffected = DBCommand.ExecuteNonQuery()


                        DBCommand.Dispose()
                        DBConnection.Dispose()
                    End Using
                End If

                ' A changed UserID is carried into memberships, verification policy ACLs and
                ' auditing, so those rows keep pointing at the same user. This runs after the user
                ' row itself is updated.
                If tmpDataRow("UserID").ToString <> UserID Then
                    ' We should only need to change the UserID in two situations:
                    '   a. In circumstances where the user account was created in Passwordstate with an email address in its user ID (i.e. User@test.com vs TEST\user)
                    '   b. If the username was changed in AD, which I don't see that often
                    SecurityGroupsMembership_UpdateUserID(UserID, tmpDataRow("UserID").ToString)
                    VerificationPoliciesACL_UpdateUserID(UserID, tmpDataRow("UserID").ToString)
                    Auditing_UpdateUserID(UserID, tmpDataRow("UserID").ToString)
                End If

            Next

        Catch ex As Exception
            ' An error ends the check for this SID only. It is recorded in session and in the
            ' debug log.
            HttpContext.Current.Session("ErrorCode") = ex.Message
            HttpContext.Current.Session("stacktrace") = ex.StackTrace

            Passwordstate.Common.AddDebugInfoData("General Error", "Error Code = " & ex.Message & ", StackTrace = " & ex.StackTrace, "Error")

            Exit Sub
        End Try
    End Sub


    Sub SecurityGroupsMembership_UpdateUserID(ByVal OldUserID As String, ByVal NewUserID As String)
        Using DBConnection As New OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            Dim intRowsAffected As Integer = 0
            ' Placeholder order: new UserID first, then old. Both are lowercased to match how
            ' UserIDs are stored.
            Dim strSQL As String = "UPDATE [PR_SecurityGroupsMembership] SET UserID = ? WHERE UserID = ?"
            Dim DBCommand As New OleDbCommand(strSQL, DBConnection)

            DBCommand.Parameters.AddWithValue("UserID", NewUserID.ToLower)    ' This is the new value from AD
            DBCommand.Parameters.AddWithValue("UserID", OldUserID.ToLower)    ' This is the old value, currently in Passwordstate

            DBConnection.Open()

            intRowsAffected = DBCommand.ExecuteNonQuery()

            DBCommand.Dispose()
            DBConnection.Dispose()
        End Using
    End Sub


    Sub VerificationPoliciesACL_UpdateUserID(ByVal OldUserID As String, ByVal NewUserID As String)
        Using DBConnection As New OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            Dim intRowsAffected As Integer = 0
            Dim strSQL As String = "UPDATE [PR_VerificationPoliciesACL] SET UserID = ? WHERE UserID = ?"
            Dim DBCommand As New OleDbCommand(strSQL, DBConnection)

            DBCommand.Parameters.AddWithValue("UserID", NewUserID.ToLower)    ' This is the new value from AD
            DBCommand.Parameters.AddWithValue("UserID", OldUserID.ToLower)    ' This is the old value, currently in Passwordstate

            DBConnection.Open()

            intRowsAffected = DBCommand.ExecuteNonQuery()

            DBCommand.Dispose()
            DBConnection.Dispose()
        End Using
    End Sub


    Sub Auditing_UpdateUserID(ByVal OldUserID As String, ByVal NewUserID As String)
        Using DBConnection As New OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            Dim intRowsAffected As Integer = 0
            ' The four values bind in order: SET UserID = new, REPLACE(Description, old, new),
            ' WHERE UserID = old.
            Dim strSQL As String = "UPDATE [PR_Auditing] SET UserID = ?, Description = REPLACE(Description, ?, ?) WHERE UserID = ?"
            Dim DBCommand As New OleDbCommand(strSQL, DBConnection)

            DBCommand.Parameters.AddWithValue("UserID", NewUserID.ToLower)    ' This is the new value from AD
            DBCommand.Parameters.AddWithValue("UserID", OldUserID.ToLower)    ' This is the old value, currently in Passwordstate
            DBCommand.Parameters.AddWithValue("UserID", NewUserID.ToLower)    ' This is the new value from AD
            DBCommand.Parameters.AddWithValue("UserID", OldUserID.ToLower)    ' This is the old value, currently in Passwordstate

            DBConnection.Open()

            intRowsAffected = DBCommand.ExecuteNonQuery()

            DBCommand.Dispose()
            DBConnection.Dispose()
        End Using
    End Sub


    Function CheckIfUserIDIn_SecurityGroupsMembership_PS_DataTable(ByVal SID As String) As Boolean
        Dim blnReturnValue As Boolean = False

        ' Case-insensitive SID match. True when at least one row matches. The two functions below
        ' work the same way.
        Dim query = From myRow In SecurityGroupsMembership_PS_DataTable Where myRow.Field(Of String)("SID").ToLower = SID.ToLower

        ' Need to get the number of user accounts that match.
        For Each row In query
            blnReturnValue = True
        Next

        CheckIfUserIDIn_SecurityGroupsMembership_PS_DataTable = blnReturnValue
    End Function


    Function CheckIfUserIDIn_SecurityGroupsMembership_AD_DataTable(ByVal SID As String) As Boolean
        Dim blnReturnValue As Boolean = False

        Dim query = From myRow In SecurityGroupsMembership_AD_DataTable Where myRow.Field(Of String)("SID").ToLower = SID.ToLower

        ' Need to get the number of user accounts that match.
        For Each row In query
            blnReturnValue = True
        Next

        CheckIfUserIDIn_SecurityGroupsMembership_AD_DataTable = blnReturnValue
    End Function


    Function CheckIfUserIDIn_AllUserAccounts_DataTable(ByVal SID As String) As Boolean
        Dim blnReturnValue As Boolean = False

        Dim query = From myRow In AllUserAccounts_DataTable Where myRow.Field(Of String)("SID").ToLower = SID.ToLower

        ' Need to get the number of user accounts that match.
        For Each row In query
            blnReturnValue = True
        Next

        CheckIfUserIDIn_AllUserAccounts_DataTable = blnReturnValue
    End Function


    ''' <summary>
    ''' Exact match on UserID. True when at least one membership row exists.
    ''' </summary>
    Function CheckIfUserInSecurityGroups(ByVal UserID As String) As Boolean
        ' Returns a flag to indicate if the user account is a member of any Security Group
        Dim strSQL As String = "", blnCheckIfUserInSecurityGroups As Boolean = False

        Using DBConnection As New OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            DBConnection.Open()

            strSQL = "SELECT SGMID FROM [PR_SecurityGroupsMembership] WHERE (UserID = ?)"

            Dim DBCommand As New OleDbCommand(strSQL, DBConnection)
            DBCommand.Parameters.AddWithValue("UserID", UserID)

            Dim DBDataReader As OleDbDataReader = DBCommand.ExecuteReader

            If DBDataReader.HasRows Then
                blnCheckIfUserInSecurityGroups = True
            End If

            DBDataReader.Dispose()
            DBCommand.Dispose()
        End Using

        CheckIfUserInSecurityGroups = blnCheckIfUserInSecurityGroups
    End Function


    Sub UpdateADSyncTime(ByVal SecurityGroupID As Integer)
        Dim strSQL As String = ""

        Using DBConnection As New OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            Dim Count As Integer

            ' GetDate() takes the database server's clock, not the web server's.
            strSQL = "UPDATE [PR_SecurityGroups] SET ADSyncTime = GetDate() WHERE (SecurityGroupID = ?)"

            Dim DBCommand As New OleDbCommand(strSQL, DBConnection)
            DBCommand.Parameters.AddWithValue("SecurityGroupID", SecurityGroupID)

            DBConnection.Open()

            Count = DBCommand.ExecuteNonQuery()

            DBCommand.Dispose()
            DBConnection.Dispose()
        End Using
    End Sub


    ''' <summary>
    ''' Returns the NetBIOS name of the domain whose FQDN or domain controller FQDN equals the
    ''' argument. The last match wins, and the result is empty when none match. On an error it
    ''' redirects with the FQDN URL-encoded, which ends the request.
    ''' </summary>
    Function GetUsersNetBIOSDomain(ByVal FQDN As String) As String
        Dim strNetBIOSDomain As String = ""

        Try
            Dim strSQL As String = ""
            Dim DBCommand As OleDbCommand
            Dim DBConnection As OleDbConnection
            Dim DBDataReader As OleDbDataReader

            DBConnection = New OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            DBConnection.Open()

            strSQL = "SELECT * FROM [PR_ADDomains] WHERE (FQDN = ?) OR (DomainControllerFQDN = ?)"
            DBCommand = New OleDbCommand(strSQL, DBConnection)
            DBCommand.Parameters.AddWithValue("FQDN", FQDN)
            DBCommand.Parameters.AddWithValue("DomainControllerFQDN", FQDN)
            DBDataReader = DBCommand.ExecuteReader()

            If DBDataReader.HasRows Then
                While DBDataReader.Read()
                    strNetBIOSDomain = DBDataReader("ADDomainNetBIOS").ToString
                End While
            End If

            DBDataReader.Dispose()
            DBCommand.Dispose()
            DBConnection.Dispose()

        Catch ex As Exception
            HttpContext.Current.Response.Redirect("/error/aderror.aspx?FQDN=" & HttpContext.Current.Server.UrlEncode(FQDN))
        End Try


        GetUsersNetBIOSDomain = strNetBIOSDomain
    End Function


    ' Actions Grid code
    Protected Sub GridActionsComboBox_SelectedIndexChanged(sender As Object, e As Telerik.Web.UI.RadComboBoxSelectedIndexChangedEventArgs) Handles GridActionsComboBox.SelectedIndexChanged
        ' "0" shows all rows without paging. "Save" keeps the current page size. Any other value
        ' is used as the page size.
        Dim pageSize As String = GridActionsComboBox.SelectedValue

        If pageSize = "0" Then
            RadGrid1.AllowPaging = False
        ElseIf pageSize = "Save" Then
            pageSize = RadGrid1.PageSize
        Else
            RadGrid1.AllowPaging = True
            RadGrid1.PageSize = pageSize
        End If

        Passwordstate.GridSetting.SaveGridSettings("PR_SecurityGroups", Session("ScreenResolution"), RadGrid1, pageSize)
        RadGrid1.CurrentPageIndex = 0
        RadGrid1.Rebind()

        ' Going back to the prompt item lets the same action be chosen again and raise this event.
        GridActionsComboBox.SelectedValue = "Grid Layout Actions..."

        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "runJavaScript", "displayPopupMessage('Grid Settings Successfully Saved.');", True)
    End Sub
    ' End of Actions Grid code


    Protected Sub RadGrid1_NeedDataSource(ByVal source As Object, ByVal e As Telerik.Web.UI.GridNeedDataSourceEventArgs) Handles RadGrid1.NeedDataSource
        RadGrid1.DataSource = PasswordResetPortal.SecurityGroup.QuerySecurityGroups("")
        Dim DateColumn As GridBoundColumn = DirectCast(RadGrid1.Columns.FindByUniqueName("ADSyncTime"), GridBoundColumn)

        ' The user's culture wins when set, else the system culture is used. The format is short
        ' date then short time, for example "M/d/yyyy h:mm tt" under en-US.
        If Session("UserCultureInfo").ToString <> "" Then
            Dim dateTimeFormat As DateTimeFormatInfo = New CultureInfo(Session("UserCultureInfo").ToString(), False).DateTimeFormat
            DateColumn.DataFormatString = "{0:" & dateTimeFormat.ShortDatePattern & " " & dateTimeFormat.ShortTimePattern & "}"
        Else
            Dim dateTimeFormat As DateTimeFormatInfo = New CultureInfo(Session("CultureInfo").ToString(), False).DateTimeFormat
            DateColumn.DataFormatString = "{0:" & dateTimeFormat.ShortDatePattern & " " & dateTimeFormat.ShortTimePattern & "}"
        End If
    End Sub


    ' Filtering Code
    Private Sub RadGrid1_Init(sender As Object, e As EventArgs) Handles RadGrid1.Init
        Dim filterMenu As GridFilterMenu = RadGrid1.FilterMenu
        Dim i As Integer = 0

        ' The index advances only when an item is kept, because RemoveAt shifts the following
        ' items down.
        While i < filterMenu.Items.Count
            If filterMenu.Items(i).Text = "NoFilter" Or filterMenu.Items(i).Text = "Contains" Or filterMenu.Items(i).Text = "DoesNotContain" Or filterMenu.Items(i).Text = "StartsWith" Or filterMenu.Items(i).Text = "EndsWith" Or filterMenu.Items(i).Text = "EqualTo" Or filterMenu.Items(i).Text = "NotEqualTo" Or filterMenu.Items(i).Text = "GreaterThan" Or filterMenu.Items(i).Text = "LessThan" Or filterMenu.Items(i).Text = "GreaterThanOrEqualTo" Or filterMenu.Items(i).Text = "LessThanOrEqualTo" Then
                i = i + 1
            Else
                filterMenu.Items.RemoveAt(i)
            End If
        End While
    End Sub
    ' End of Filtering Code


    Protected Sub DebugSyncDataButton_Click(sender As Object, e As EventArgs) Handles DebugSyncDataButton.Click
        Response.Redirect("/admin/securitygroups/debugadsyncdata.aspx?NavFrom=PasswordReset")

    End Sub

    Protected Sub DebugGroupMembershipButton_Click(sender As Object, e As EventArgs) Handles DebugGroupMembershipButton.Click
        Response.Redirect("/admin/passwordresetportal/securitygroups/testad.aspx")

    End Sub

End Class
