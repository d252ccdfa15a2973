-- Sample rows for the SQL Server stand-in. Local accounts: admin / Admin#2026; "broken" holds a
-- value that does not decrypt.
INSERT INTO [ADDomains] VALUES ('CORP', 'DC=corp,DC=example', 'corp.example', 1, 1);
INSERT INTO [ADDomains] VALUES ('BRANCH', 'DC=branch,DC=example', 'branch.example', 1, 0);
INSERT INTO [ADDomains] VALUES ('BRANCH', 'DC=branch,DC=example', 'dc2.branch.example', 1, 0);
INSERT INTO [ADDomains] VALUES ('LEGACY', '', 'legacy.example', 1, 0);
INSERT INTO [UserAccounts] VALUES ('Admin', 'I/O+U4eO3ABUmYBMo8BPVxudpxv/GKpc7q9XW12RDtI=');
INSERT INTO [UserAccounts] VALUES ('broken', 'not a stored value');
