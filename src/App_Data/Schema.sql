-- The tables that the Active Users screen reads.
CREATE TABLE [UserAccounts] (
    UserID nvarchar(100) NOT NULL PRIMARY KEY,
    FirstName nvarchar(100) NULL,
    Surname nvarchar(100) NULL,
    EmailAddress nvarchar(255) NULL,
    CultureInfo nvarchar(20) NULL
);

-- One row a security administrator and role.
CREATE TABLE [SecurityAdministrators] (
    UserID nvarchar(100) NOT NULL,
    Role nvarchar(100) NOT NULL,
    PRIMARY KEY (UserID, Role)
);

CREATE TABLE [Auditing] (
    AuditID int NOT NULL PRIMARY KEY,
    AuditDate datetime NOT NULL,
    UserID nvarchar(100) NULL,
    FirstName nvarchar(100) NULL,
    Surname nvarchar(100) NULL,
    Activity nvarchar(1000) NULL,
    IPAddress nvarchar(50) NULL
);
