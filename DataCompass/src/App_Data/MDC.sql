-- DataCompass database (SQLite, reached through the SQLite3 ODBC driver; web.config appSettings
-- ConnectionString). The start command makes App_Data/MDC.db from this file when it is missing:
--   sqlite3 App_Data/MDC.db < App_Data/MDC.sql
-- BOOLEAN columns read back as Boolean, DATETIME columns as DateTime.

CREATE TABLE ST_Logins (
  LoginId INTEGER PRIMARY KEY AUTOINCREMENT,
  LoginName VARCHAR(100), Password VARCHAR(100),
  FirstName VARCHAR(100), MiddleName VARCHAR(100), LastName VARCHAR(100),
  IsAccountLocked BOOLEAN DEFAULT 0, IsPwdChangeRequired BOOLEAN DEFAULT 0,
  RoleId INTEGER, FolderId INTEGER, CompanyName VARCHAR(200),
  CreationDate DATETIME, CreatedBy INTEGER, LastUpdateDate DATETIME, UpdatedBy INTEGER);

CREATE TABLE ST_Roles (
  RoleId INTEGER PRIMARY KEY AUTOINCREMENT,
  RoleName VARCHAR(100), RoleDescription VARCHAR(200),
  CreationDate DATETIME, CreatedBy INTEGER, LastUpdateDate DATETIME, UpdatedBy INTEGER);

CREATE TABLE ST_Rights (
  RightId INTEGER PRIMARY KEY AUTOINCREMENT,
  RightName VARCHAR(100), RightDescription VARCHAR(200), RightConstant VARCHAR(100),
  CreationDate DATETIME, CreatedBy INTEGER, LastUpdateDate DATETIME, UpdatedBy INTEGER);

CREATE TABLE ST_RoleRights (
  RightRoleId INTEGER PRIMARY KEY AUTOINCREMENT,
  RoleId INTEGER, RightId INTEGER,
  CreationDate DATETIME, CreatedBy INTEGER, LastUpdateDate DATETIME, UpdatedBy INTEGER);

CREATE TABLE ST_Servers (
  ServerId INTEGER PRIMARY KEY AUTOINCREMENT,
  ServerName VARCHAR(255), DisplayName VARCHAR(255), EveryoneAllowed BOOLEAN DEFAULT 0,
  CreatedBy VARCHAR(100));

CREATE TABLE ST_Files (
  FileId INTEGER PRIMARY KEY AUTOINCREMENT,
  FileName VARCHAR(255), FileDescription VARCHAR(255), FolderId INTEGER, FileContents TEXT,
  DisplayPath VARCHAR(255), IsShared BOOLEAN DEFAULT 0,
  CreationDate DATETIME DEFAULT CURRENT_TIMESTAMP, CreatedBy VARCHAR(100),
  LastUpdateDate DATETIME, UpdatedBy INTEGER);

CREATE TABLE ST_Folders (
  FolderId INTEGER PRIMARY KEY AUTOINCREMENT,
  FolderName VARCHAR(255), ParentFolderId INTEGER, FolderDescription VARCHAR(255),
  CreationDate DATETIME, CreatedBy INTEGER, LastUpdateDate DATETIME, UpdatedBy INTEGER);

CREATE TABLE ST_Preferences (
  CreatedBy VARCHAR(100), IsEmptyRow BOOLEAN, IsEmptyCol BOOLEAN, RoundToDecimal INTEGER);

-- IsServerOnInternet and IsSqlServer are written as 1/0 and read back compared with 1.
CREATE TABLE ST_OlapAccess (
  AccessId INTEGER PRIMARY KEY AUTOINCREMENT,
  OlapUserId VARCHAR(100), OlapPassword VARCHAR(100), OlapServerName VARCHAR(255),
  IsServerOnInternet INTEGER, IsSqlServer INTEGER, ServerIPAddress VARCHAR(100),
  CreationDate DATETIME, CreatedBy INTEGER, LastUpdateDate DATETIME, UpdatedBy INTEGER);

CREATE TABLE ST_LoginAccess (
  LoginAccessId INTEGER PRIMARY KEY AUTOINCREMENT,
  LoginId INTEGER, AccessId INTEGER,
  CreationDate DATETIME, CreatedBy INTEGER, LastUpdateDate DATETIME, UpdatedBy INTEGER);

CREATE TABLE ST_UserServer (
  UserServerId INTEGER PRIMARY KEY AUTOINCREMENT,
  UserId INTEGER, ServerId INTEGER,
  CreationDate DATETIME, CreatedBy INTEGER, LastUpdateDate DATETIME, UpdatedBy INTEGER);

CREATE TABLE ST_UserAuditLogs (
  AuditId INTEGER PRIMARY KEY AUTOINCREMENT,
  LoginId INTEGER, UserName VARCHAR(100), UserIp VARCHAR(100), ErrorString VARCHAR(255),
  CreationDate DATETIME DEFAULT CURRENT_TIMESTAMP, [Counter] INTEGER);

CREATE TABLE ST_Defaults (
  DefaultId INTEGER PRIMARY KEY,
  DefaultName VARCHAR(100), DefaultValue VARCHAR(255), DefaultDescription VARCHAR(255),
  CreationDate DATETIME, CreatedBy INTEGER, LastUpdateDate DATETIME, UpdatedBy INTEGER);

-- The rights that clsDBRoles.GetRights and SetRights know, by RightConstant.
INSERT INTO ST_Rights (RightName, RightConstant) VALUES
  ('Add new cube', 'add new cube'), ('Add new user', 'add new user'),
  ('Add OLAP server to system', 'add olap server to system'), ('Add rights', 'add rights'),
  ('Add role', 'add role'), ('Allow change profile', 'allow change profile'),
  ('Allow download analysis', 'allow download analysis'), ('Allow export analysis', 'allow export analysis'),
  ('Allow print', 'allow print'), ('Allow save analysis', 'allow save analysis'),
  ('Allow share analysis', 'allow share analysis'), ('Allow upload analysis', 'allow upload analysis'),
  ('Assign OLAP server to user', 'assign olap server to user'), ('Assign rights to role', 'assign rights to role'),
  ('Create local cube', 'create local cube'), ('Delete analysis', 'delete analysis'),
  ('Delete cube', 'delete cube'), ('Delete existing user', 'delete existing user'),
  ('Delete OLAP server', 'delete olap server'), ('Delete rights', 'delete rights'),
  ('Delete role', 'delete role'), ('Manage log', 'manage log'),
  ('Modify existing analysis', 'modify existing analysis'), ('Modify existing OLAP server', 'modify existing olap server'),
  ('Modify existing user', 'modify existing user'), ('Modify rights of role', 'modify rights of role'),
  ('Modify role', 'modify role'), ('Open cube', 'open cube'),
  ('View all OLAP servers', 'view all olap servers'), ('View all rights', 'view all rights'),
  ('View all users', 'view all users'), ('View analysis', 'view analysis'),
  ('View cube', 'view cube'), ('View details', 'view details'),
  ('View list of roles', 'view list of roles');
