-- 037_SecurityLib: security model, claims, tokens, user model and global settings (what CSecurityManagerDAL,
-- CUserManagerDAL and ConfigUtils read and write), with the rights, the default profile and the root and
-- administrators groups that the library needs to start.
CREATE TABLE IF NOT EXISTS GlobalSettings (Section VARCHAR(64) NOT NULL, K VARCHAR(128) NOT NULL, V TEXT, PRIMARY KEY (Section, K));
CREATE TABLE IF NOT EXISTS SecurityRight (ID INT PRIMARY KEY, ResourceType VARCHAR(64) NOT NULL, Name VARCHAR(64) NOT NULL,
  Description VARCHAR(64) NOT NULL, GroupName VARCHAR(64) NOT NULL);
CREATE TABLE IF NOT EXISTS SecurityProfile (ID INT PRIMARY KEY, Name VARCHAR(128) NOT NULL);
CREATE TABLE IF NOT EXISTS SecurityClaim (PrincipalID CHAR(36) NOT NULL, ResourceID CHAR(36) NOT NULL, ProfileID INT NOT NULL,
  RightID INT NOT NULL, Permission INT NOT NULL, PRIMARY KEY (PrincipalID, RightID, ProfileID, ResourceID));
CREATE TABLE IF NOT EXISTS SecurityToken (TokenId CHAR(36) PRIMARY KEY, UserName VARCHAR(255) NOT NULL, Token LONGBLOB NOT NULL,
  KEY (UserName));
CREATE TABLE IF NOT EXISTS users (id INT NOT NULL AUTO_INCREMENT UNIQUE, SecurityId CHAR(36) PRIMARY KEY, LoginId VARCHAR(255),
  Descr TEXT, nm VARCHAR(255), PasswordHash VARCHAR(128), disabled TEXT, phone VARCHAR(64), email VARCHAR(255), XML TEXT,
  ActiveDirectoryID VARCHAR(255));
CREATE TABLE IF NOT EXISTS UserGroup (SecurityId CHAR(36) PRIMARY KEY, Name VARCHAR(255), Description TEXT,
  ActiveDirectoryID VARCHAR(255), ActiveDirectoryName VARCHAR(255), ShowHierarchy TINYINT(1) NOT NULL DEFAULT 0);
CREATE TABLE IF NOT EXISTS UserToUserGroup (UserID CHAR(36) NOT NULL, GroupID CHAR(36) NOT NULL, PRIMARY KEY (UserID, GroupID));
CREATE TABLE IF NOT EXISTS UserGroupToUserGroup (GroupID CHAR(36) NOT NULL, ParentGroupID CHAR(36) NOT NULL,
  PRIMARY KEY (GroupID, ParentGroupID));
CREATE TABLE IF NOT EXISTS Settings (K VARCHAR(128) PRIMARY KEY, V TEXT);
CREATE TABLE IF NOT EXISTS Reports (Owner VARCHAR(255) NOT NULL, Name VARCHAR(255) NOT NULL, Scheduled TINYINT(1) NOT NULL DEFAULT 0,
  Shared TINYINT(1) NOT NULL DEFAULT 0, PRIMARY KEY (Owner, Name));

INSERT IGNORE INTO SecurityRight VALUES
 (4000,'User','6.3233.4000.1','6.3233.4000.2','UserRightGroupConfiguration'),(4001,'User','6.3233.4001.1','6.3233.4001.2','UserRightGroupConfiguration'),
 (4002,'User','6.3233.4002.1','6.3233.4002.2','UserRightGroupConfiguration'),(4003,'User','6.3233.4003.1','6.3233.4003.2','UserRightGroupMisc'),
 (4004,'User','6.3233.4004.1','6.3233.4004.2','UserRightGroupConfiguration'),(4005,'User','6.3233.4005.1','6.3233.4005.2','UserRightGroupMisc'),
 (4100,'User Group','6.3233.4100.1','6.3233.4100.2','UserGroupRightGroupMisc'),(4101,'User Group','6.3233.4101.1','6.3233.4101.2','UserGroupRightGroupConfiguration'),
 (4102,'User Group','6.3233.4102.1','6.3233.4102.2','UserGroupRightGroupConfiguration'),(4103,'User Group','6.3233.4103.1','6.3233.4103.2','UserGroupRightGroupConfiguration'),
 (4104,'User Group','6.3233.4104.1','6.3233.4104.2','UserGroupRightGroupConfiguration'),(4105,'User Group','6.3233.4105.1','6.3233.4105.2','UserGroupRightGroupConfiguration'),
 (4106,'User Group','6.3233.4106.1','6.3233.4106.2','UserGroupRightGroupConfiguration');
INSERT IGNORE INTO SecurityProfile VALUES (1, 'Default');
-- the root group (fixed id) and the administrators group, which holds every user and group right on the root group
INSERT IGNORE INTO UserGroup (SecurityId, Name, Description) VALUES
 ('55736572-7300-0000-0000-000000000000', '<All Users>', ''), ('41646d69-6e73-0000-0000-000000000000', 'Administrators', '');
INSERT IGNORE INTO UserGroupToUserGroup VALUES ('41646d69-6e73-0000-0000-000000000000', '55736572-7300-0000-0000-000000000000');
INSERT IGNORE INTO Settings VALUES ('AdminUserGroupID', '41646d69-6e73-0000-0000-000000000000');
-- the default users group (DefaultUserGroupID) under the root group
INSERT IGNORE INTO UserGroup (SecurityId, Name, Description) VALUES ('55736572-7347-0000-0000-000000000000', 'Users', '');
INSERT IGNORE INTO UserGroupToUserGroup VALUES ('55736572-7347-0000-0000-000000000000', '55736572-7300-0000-0000-000000000000');
INSERT IGNORE INTO Settings VALUES ('DefaultUserGroupID', '55736572-7347-0000-0000-000000000000');
INSERT IGNORE INTO SecurityClaim SELECT '41646d69-6e73-0000-0000-000000000000', '55736572-7300-0000-0000-000000000000', 1, ID, 1 FROM SecurityRight;
-- the servers of the farm that a security change is told to (Internal/Security.asmx): the SeerWS host at the proxies' address
INSERT IGNORE INTO GlobalSettings VALUES ('Farm', 'Servers', 'http://127.0.0.1:50000');
