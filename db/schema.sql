-- Tables of the password reset portal that the Security Groups page and its modules use (SQLite).
CREATE TABLE PR_ADDomains (ADDomainID INTEGER PRIMARY KEY, ADDomainNetBIOS TEXT NOT NULL, FQDN TEXT NOT NULL, ADDomainLDAP TEXT NOT NULL, DomainControllerFQDN TEXT NOT NULL DEFAULT '', PrivilegedAccountID INTEGER NOT NULL);
CREATE TABLE PR_PrivilegedAccounts (PrivilegedAccountID INTEGER PRIMARY KEY, UserName TEXT NOT NULL, Password TEXT);
CREATE TABLE PR_SecurityGroups (SecurityGroupID INTEGER PRIMARY KEY, SecurityGroupName TEXT NOT NULL, ADDomainNetBIOS TEXT NOT NULL, ObjectSID TEXT NOT NULL, ADSyncTime DATETIME NOT NULL DEFAULT '1900-01-01 00:00:00');
CREATE TABLE PR_SecurityGroupsMembership (SGMID INTEGER PRIMARY KEY, SecurityGroupID INTEGER NOT NULL, UserID TEXT NOT NULL);
CREATE TABLE PR_UserAccounts (UserAccountID INTEGER PRIMARY KEY, SID TEXT NOT NULL, UserID TEXT NOT NULL, FirstName TEXT NOT NULL DEFAULT '', Surname TEXT NOT NULL DEFAULT '', EmailAddress TEXT NOT NULL DEFAULT '', UserPrincipalName TEXT NOT NULL DEFAULT '', pwdLastSet DATETIME, maxPwdAgeInDays INTEGER NOT NULL DEFAULT 0, UserCannotChangePassword BIT NOT NULL DEFAULT 0, PasswordNeverExpires BIT NOT NULL DEFAULT 0);
CREATE TABLE PR_VerificationPoliciesACL (ACLID INTEGER PRIMARY KEY, VerificationPolicyID INTEGER NOT NULL, UserID TEXT NOT NULL);
CREATE TABLE PR_Auditing (AuditID INTEGER PRIMARY KEY, AuditDateTime DATETIME NOT NULL, UserID TEXT NOT NULL, Description TEXT NOT NULL);
CREATE TABLE PR_SystemSettings (CultureInfo TEXT NOT NULL, InactivityTimeout INTEGER NOT NULL, PassiveNode BIT NOT NULL, PR_ADNoSecurityGroups TEXT NOT NULL, OTPLength INTEGER NOT NULL, OTPExpiryMinutes INTEGER NOT NULL);
CREATE TABLE PR_License (UserLicenses INTEGER NOT NULL);
-- Portal administrators (signed-in Windows users), their admin roles, saved grid layouts, debug log.
CREATE TABLE UserAccounts (UserID TEXT PRIMARY KEY, UserCultureInfo TEXT NOT NULL DEFAULT '', ScreenResolution TEXT NOT NULL DEFAULT '1920x1080');
CREATE TABLE SecurityAdministrators (UserID TEXT NOT NULL, Role TEXT NOT NULL);
CREATE TABLE GridSettings (UserID TEXT NOT NULL, GridName TEXT NOT NULL, ScreenResolution TEXT NOT NULL, PageSize INTEGER NOT NULL);
CREATE TABLE DebugInfo (DebugID INTEGER PRIMARY KEY, DebugDateTime DATETIME NOT NULL, UserID TEXT NOT NULL, DebugType TEXT NOT NULL, Description TEXT NOT NULL, Level TEXT NOT NULL);

INSERT INTO PR_SystemSettings VALUES ('en-US', 20, 0, '0', 6, 10);
