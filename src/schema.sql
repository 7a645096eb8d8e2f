CREATE TABLE [PR_ADDomains] ([ADDomainID] INT AUTO_INCREMENT PRIMARY KEY, [ADDomainNetBIOS] VARCHAR(50), [FQDN] VARCHAR(255), [ADDomainLDAP] VARCHAR(255), [PrivilegedAccountID] INT, [DomainControllerFQDN] VARCHAR(255));
CREATE TABLE [PR_PrivilegedAccounts] ([PrivilegedAccountID] INT AUTO_INCREMENT PRIMARY KEY, [UserName] VARCHAR(255), [Password] VARCHAR(255));
CREATE TABLE [PR_Users] ([UserID] INT AUTO_INCREMENT PRIMARY KEY, [SID] VARCHAR(100), [LoginName] VARCHAR(255), [FirstName] VARCHAR(255), [Surname] VARCHAR(255), [EmailAddress] VARCHAR(255), [UserPrincipalName] VARCHAR(255), [LastPasswordChange] DATETIME, [MaximumPasswordAge] FLOAT, [UserCannotChangePassword] BIT, [PasswordNeverExpires] BIT);
CREATE TABLE [PR_SecurityGroups] ([SecurityGroupID] INT AUTO_INCREMENT PRIMARY KEY, [SecurityGroupName] VARCHAR(255), [ObjectSID] VARCHAR(100), [Description] VARCHAR(1000), [ADDomainNetBIOS] VARCHAR(50), [DateAdded] DATETIME);
CREATE TABLE [PR_SecurityGroupMembers] ([SecurityGroupID] INT, [SecurityGroupName] VARCHAR(255), [DisplayName] VARCHAR(255), [LoginName] VARCHAR(255));
CREATE TABLE [PR_SecurityAdmins] ([LoginName] VARCHAR(255), [Role] VARCHAR(100));
CREATE TABLE [PR_License] ([NumberOfLicenses] INT);
