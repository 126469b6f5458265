-- Schema and seed of the SQL Server stand-in (MariaDB, loaded by sqlserver.sh on each start): the enterprise
-- catalog, a plain encyclopedia, a LibNet and workspace-enabled one, and the SQL login that the runs use.

DROP DATABASE IF EXISTS ElvatorEnterpriseCatalog;
CREATE DATABASE ElvatorEnterpriseCatalog;
USE ElvatorEnterpriseCatalog;
-- Users and groups alike; ALICE is in ARCHITECTS, which is in EVERYONE; BOB is in no group.
CREATE TABLE `User` (UserID INT PRIMARY KEY, UserName VARCHAR(128) NOT NULL, AuditID VARCHAR(64));
INSERT INTO `User` VALUES (1, 'EVERYONE', NULL), (2, 'ARCHITECTS', NULL), (3, 'ALICE', 'AUD-1003'), (4, 'BOB', 'AUD-1004');
CREATE TABLE UserGroups (Parent INT NOT NULL, Child INT NOT NULL);
INSERT INTO UserGroups VALUES (2, 3), (1, 2);
CREATE TABLE Encyclopedia (EncyID INT PRIMARY KEY, EncyName VARCHAR(128) NOT NULL);
INSERT INTO Encyclopedia VALUES (1, 'ElvatorEncy'), (2, 'ElvatorLibNet');
CREATE TABLE UserEncyRole (UserID INT NOT NULL, EncyID INT NOT NULL);
INSERT INTO UserEncyRole VALUES (2, 1), (1, 2), (4, 1);
CREATE TABLE Version (Name VARCHAR(64) PRIMARY KEY, Value VARCHAR(255));
INSERT INTO Version VALUES ('LASTMAINTAINEDBY', 'SAXT 11.4');
CREATE TABLE XTUserEncyXML (UserID INT NOT NULL, EncyID INT NOT NULL, XML LONGTEXT);
INSERT INTO XTUserEncyXML VALUES (3, 1, '<Settings><Workspace>Enterprise Architects Workspace</Workspace></Settings>');

DROP DATABASE IF EXISTS ElvatorEncy;
CREATE DATABASE ElvatorEncy;
USE ElvatorEncy;
CREATE TABLE SAPROPERTIES (Name VARCHAR(64) PRIMARY KEY, Value VARCHAR(255));
INSERT INTO SAPROPERTIES VALUES ('WorkspacesSchema', '0'), ('SCHEMAVERSION', '10'), ('OPTIMIZEDXTREADERENABLED', '0');
CREATE TABLE FILES (Name VARCHAR(255) PRIMARY KEY, Data LONGBLOB);
INSERT INTO FILES VALUES ('CognosServerInfo', '<CognosConfigRoot><ServerName>cognos-ency</ServerName><PortNumber>9300</PortNumber></CognosConfigRoot>');
CREATE TABLE Workspaces (WorkspaceID INT PRIMARY KEY, ParentID INT NOT NULL, Name VARCHAR(255) NOT NULL);
INSERT INTO Workspaces VALUES (1, 0, 'Enterprise Architects Workspace'), (2, 1, 'Business Architecture'),
    (3, 1, 'Application Architecture'), (4, 3, 'Integration Team');
-- The workspaces under parent, one a line, indented two spaces a level
CREATE FUNCTION sasf_workspacesRetrieveTree(parent INT) RETURNS TEXT READS SQL DATA RETURN (
    WITH RECURSIVE tree AS (
        SELECT WorkspaceID, Name, 0 AS Depth, CAST(LPAD(WorkspaceID, 10, '0') AS CHAR(2000)) AS Path FROM Workspaces WHERE ParentID = parent
        UNION ALL SELECT w.WorkspaceID, w.Name, tree.Depth + 1, CONCAT(tree.Path, LPAD(w.WorkspaceID, 10, '0'))
        FROM Workspaces w JOIN tree ON w.ParentID = tree.WorkspaceID)
    SELECT GROUP_CONCAT(CONCAT(REPEAT('  ', Depth), Name) ORDER BY Path SEPARATOR '\r\n') FROM tree);

DROP DATABASE IF EXISTS ElvatorLibNet;
CREATE DATABASE ElvatorLibNet;
USE ElvatorLibNet;
CREATE TABLE SAPROPERTIES (Name VARCHAR(64) PRIMARY KEY, Value VARCHAR(255));
INSERT INTO SAPROPERTIES VALUES ('WorkspacesSchema', '1'), ('SCHEMAVERSION', '9'), ('OPTIMIZEDXTREADERENABLED', '1');
CREATE TABLE FILES (Name VARCHAR(255) PRIMARY KEY, Data LONGBLOB);
INSERT INTO FILES VALUES ('CognosServerInfo', '<CognosConfigRoot><ServerName>cognos-libnet</ServerName><PortNumber>9400</PortNumber></CognosConfigRoot>');
CREATE TABLE Workspaces (WorkspaceID INT PRIMARY KEY, ParentID INT NOT NULL, Name VARCHAR(255) NOT NULL);
INSERT INTO Workspaces VALUES (1, 0, 'Enterprise Architects Workspace'), (2, 1, 'Library Curators'),
    (3, 2, 'Release 2026'), (4, 1, 'Reporting');
CREATE FUNCTION sasf_workspacesRetrieveTree(parent INT) RETURNS TEXT READS SQL DATA RETURN (
    WITH RECURSIVE tree AS (
        SELECT WorkspaceID, Name, 0 AS Depth, CAST(LPAD(WorkspaceID, 10, '0') AS CHAR(2000)) AS Path FROM Workspaces WHERE ParentID = parent
        UNION ALL SELECT w.WorkspaceID, w.Name, tree.Depth + 1, CONCAT(tree.Path, LPAD(w.WorkspaceID, 10, '0'))
        FROM Workspaces w JOIN tree ON w.ParentID = tree.WorkspaceID)
    SELECT GROUP_CONCAT(CONCAT(REPEAT('  ', Depth), Name) ORDER BY Path SEPARATOR '\r\n') FROM tree);

-- The SQL login of the runs (connectionStrings DBUser and DBPassword)
CREATE OR REPLACE USER 'saxt'@'localhost' IDENTIFIED BY 'Saxt!2026';
GRANT ALL ON ElvatorEnterpriseCatalog.* TO 'saxt'@'localhost';
GRANT ALL ON ElvatorEncy.* TO 'saxt'@'localhost';
GRANT ALL ON ElvatorLibNet.* TO 'saxt'@'localhost';
