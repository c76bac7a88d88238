-- Sample data for the start and the tests: alice is a security administrator with "PS Auditing" and
-- the culture en-GB, bob a security administrator without that role and with no culture, carol an
-- account with no role.
INSERT INTO [UserAccounts] (UserID, FirstName, Surname, EmailAddress, CultureInfo) VALUES
    ('alice', 'Alice', 'Archer', 'alice@example.com', 'en-GB'),
    ('bob', 'Bob', 'Baker', 'bob@example.com', NULL),
    ('carol', 'Carol', 'Cooper', 'carol@example.com', NULL);

INSERT INTO [SecurityAdministrators] (UserID, Role) VALUES
    ('alice', 'PS Auditing'),
    ('alice', 'PS Administrator'),
    ('bob', 'PS Administrator');

INSERT INTO [Auditing] (AuditID, AuditDate, UserID, FirstName, Surname, Activity, IPAddress) VALUES
    (1, '2026-12-01 08:00:00', 'alice', 'Alice', 'Archer', 'Audit event 01', '10.0.0.1'),
    (2, '2026-12-01 09:15:00', 'bob', 'Bob', 'Baker', 'Audit event 02', '10.0.0.2'),
    (3, '2026-12-02 10:30:00', 'carol', 'Carol', 'Cooper', 'Audit event 03', '10.0.0.3'),
    (4, '2026-12-03 11:45:00', 'alice', 'Alice', 'Archer', 'Audit event 04', '10.0.0.1'),
    (5, '2026-12-04 12:00:00', 'bob', 'Bob', 'Baker', 'Audit event 05', '10.0.0.2'),
    (6, '2026-12-05 13:10:00', 'alice', 'Alice', 'Archer', 'Audit event 06', '10.0.0.1'),
    (7, '2026-12-06 14:20:00', 'carol', 'Carol', 'Cooper', 'Audit event 07', '10.0.0.3'),
    (8, '2026-12-07 15:30:00', 'bob', 'Bob', 'Baker', 'Audit event 08', '10.0.0.2'),
    (9, '2026-12-08 16:40:00', 'alice', 'Alice', 'Archer', 'Audit event 09', '10.0.0.1'),
    (10, '2026-12-09 17:50:00', 'bob', 'Bob', 'Baker', 'Audit event 10', '10.0.0.2'),
    (11, '2026-12-10 18:00:00', 'carol', 'Carol', 'Cooper', 'Audit event 11', '10.0.0.3'),
    (12, '2026-12-11 19:05:00', 'alice', 'Alice', 'Archer', 'Audit event 12', '10.0.0.1');
