INSERT INTO [PR_PrivilegedAccounts] ([UserName], [Password]) VALUES ('CORP\\Administrator', 'Portal-Admin1');
INSERT INTO [PR_ADDomains] ([ADDomainNetBIOS], [FQDN], [ADDomainLDAP], [PrivilegedAccountID], [DomainControllerFQDN]) VALUES ('CORP', 'corp.portal.test', 'dc=corp,dc=portal,dc=test', 1, 'dc1.corp.portal.test');
INSERT INTO [PR_SecurityAdmins] ([LoginName], [Role]) VALUES ('CORP\\secadmin', 'PR Security Groups');
