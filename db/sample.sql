-- Sample rows for db/schema.sql, matching the directory in stubs/DirectoryServices/sample.ldif.
-- Load after the schema: sqlite3 app.db ".read schema.sql" ".read sample.sql". UserIDs are lower-case netbios\sam,
-- SIDs are S-1-5-21-... text as in the LDIF, times are 'yyyy-MM-dd HH:mm:ss' ('1900-01-01 00:00:00' = never synced),
-- privileged passwords are base64(16-byte IV || AES-256-CBC ciphertext) under appSetting EncryptionKey.

-- Privileged accounts (passwords Corp#Reset2026 and Eu#Reset2026, as in the LDIF's userPassword).
INSERT INTO PR_PrivilegedAccounts VALUES (1, 'corp\svc-pwreset', 'jixu2hX6aBQ3ypxloJAOXkdhbV2LZ7ZM8qSfU+PbmVk=');
INSERT INTO PR_PrivilegedAccounts VALUES (2, 'eu\svc-pwreset', 'J7DF09s/L04rY/RyYLNS1jXw9pn5pvggwAthzMCuKjo=');

-- Domains: CORP is reached by its DNS name, EU (child domain) through its domain controller.
INSERT INTO PR_ADDomains VALUES (1, 'CORP', 'corp.example.com', 'DC=corp,DC=example,DC=com', '', 1);
INSERT INTO PR_ADDomains VALUES (2, 'EU', 'eu.corp.example.com', 'DC=eu,DC=corp,DC=example,DC=com', 'dc1.eu.corp.example.com', 2);

-- Groups: 1 main (directory cn "Password Reset Users": renamed on sync), 3 never synced, 4 SID in no directory.
INSERT INTO PR_SecurityGroups VALUES (1, 'Reset Users', 'CORP', 'S-1-5-21-1004336348-1177238915-682003330-1101', '2026-11-30 09:15:00');
INSERT INTO PR_SecurityGroups VALUES (2, 'Helpdesk Staff', 'CORP', 'S-1-5-21-1004336348-1177238915-682003330-1102', '2026-11-30 09:20:00');
INSERT INTO PR_SecurityGroups VALUES (3, 'EU Staff', 'EU', 'S-1-5-21-2127521184-1604012920-1887927527-1301', '1900-01-01 00:00:00');
INSERT INTO PR_SecurityGroups VALUES (4, 'Contractors', 'CORP', 'S-1-5-21-1004336348-1177238915-682003330-1199', '2026-10-01 14:00:00');

-- Accounts (7; the licence count is 9). Columns: ID, SID, UserID, FirstName, Surname, EmailAddress, UserPrincipalName,
-- pwdLastSet, maxPwdAgeInDays, UserCannotChangePassword, PasswordNeverExpires.
INSERT INTO PR_UserAccounts VALUES (1, 'S-1-5-21-1004336348-1177238915-682003330-1201', 'corp\alice', 'Alice', 'Archer', 'alice.archer@corp.example.com', 'alice@corp.example.com', '2099-01-01 00:00:00', 42, 0, 0);   -- PSO: 42 becomes 60
INSERT INTO PR_UserAccounts VALUES (2, 'S-1-5-21-1004336348-1177238915-682003330-1202', 'corp\bob', 'Bob', 'Baker', 'bob.baker@corp.example.com', 'bob@corp.example.com', '2099-01-01 00:00:00', 42, 0, 0);   -- surname and e-mail changed
INSERT INTO PR_UserAccounts VALUES (3, 'S-1-5-21-1004336348-1177238915-682003330-1203', 'corp\carol', 'Carol', 'Chen', 'carol.chen@corp.example.com', 'carol@corp.example.com', NULL, 0, 0, 0);   -- account exists, added to group 1
INSERT INTO PR_UserAccounts VALUES (4, 'S-1-5-21-1004336348-1177238915-682003330-1204', 'corp\dave', 'Dave', 'Dunn', '', '', NULL, 0, 0, 0);   -- departed, kept (group 2)
INSERT INTO PR_UserAccounts VALUES (5, 'S-1-5-21-1004336348-1177238915-682003330-1205', 'corp\erin', 'Erin', 'Evans', '', '', NULL, 0, 0, 0);   -- departed, deleted
INSERT INTO PR_UserAccounts VALUES (6, 'S-1-5-21-1004336348-1177238915-682003330-1207', 'george@corp.example.com', 'George', 'Green', 'george.green@corp.example.com', 'george@corp.example.com', '2099-01-01 00:00:00', 42, 0, 0);   -- becomes corp\george
INSERT INTO PR_UserAccounts VALUES (7, 'S-1-5-21-1004336348-1177238915-682003330-1208', 'corp\henry', 'Henry', 'Hall', 'henry.hall@corp.example.com', 'henry@corp.example.com', NULL, 0, 0, 1);   -- password never expires

INSERT INTO PR_SecurityGroupsMembership VALUES (1, 1, 'corp\alice');
INSERT INTO PR_SecurityGroupsMembership VALUES (2, 1, 'corp\bob');
INSERT INTO PR_SecurityGroupsMembership VALUES (3, 1, 'corp\dave');
INSERT INTO PR_SecurityGroupsMembership VALUES (4, 1, 'corp\erin');
INSERT INTO PR_SecurityGroupsMembership VALUES (5, 1, 'george@corp.example.com');
INSERT INTO PR_SecurityGroupsMembership VALUES (6, 1, 'corp\henry');
INSERT INTO PR_SecurityGroupsMembership VALUES (7, 2, 'corp\carol');
INSERT INTO PR_SecurityGroupsMembership VALUES (8, 2, 'corp\dave');

-- george's old UserID in a verification policy ACL and in auditing (carried over to corp\george).
INSERT INTO PR_VerificationPoliciesACL VALUES (1, 1, 'george@corp.example.com');
INSERT INTO PR_VerificationPoliciesACL VALUES (2, 1, 'corp\alice');
INSERT INTO PR_Auditing VALUES (1, '2026-11-02 08:00:00', 'george@corp.example.com', 'Password reset by george@corp.example.com through the portal.');
INSERT INTO PR_Auditing VALUES (2, '2026-11-03 10:30:00', 'corp\alice', 'Password reset by corp\alice through the portal.');

-- Licences: 9, so a sync of group 1 creates frank and hans, then leaves ivy out (alert).
INSERT INTO PR_License VALUES (9);

-- Portal sign-in users: admin holds the Security Groups admin role, helpdesk does not.
INSERT INTO UserAccounts VALUES ('corp\admin', 'en-GB', '1920x1080');
INSERT INTO UserAccounts VALUES ('corp\helpdesk', '', '1920x1080');
INSERT INTO SecurityAdministrators VALUES ('corp\admin', 'PR Security Groups');
INSERT INTO SecurityAdministrators VALUES ('corp\helpdesk', 'PR Reports');
