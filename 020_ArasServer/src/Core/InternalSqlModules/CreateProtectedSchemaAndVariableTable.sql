-- Run as the database owner when the server first meets a database: the schema [protected] and
-- its VARIABLE table, where the distributed synchronizer keeps values that the application user
-- [aras_innovator] may not read or write (ProtectedDbDistributedSynchronizer).
IF SCHEMA_ID(N'protected') IS NULL
    EXEC (N'CREATE SCHEMA [protected]');

IF OBJECT_ID(N'[protected].[VARIABLE]', N'U') IS NULL
    EXEC (N'CREATE TABLE [protected].[VARIABLE] (
        [ID]         CHAR(32) NOT NULL PRIMARY KEY,
        [NAME]       NVARCHAR(128) NOT NULL,
        [VALUE]      NVARCHAR(MAX) NULL,
        [CREATED_ON] DATETIME NULL)');

DENY SELECT, INSERT, UPDATE, DELETE ON SCHEMA::[protected] TO [aras_innovator];
