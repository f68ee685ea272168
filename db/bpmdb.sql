-- The workflow server's database (catalog BPMDB), reached as BPMDB.dbo.X: the users' accounts with
-- their office (region), which 052 actReport02 reads by an applicant's employee number. Loaded by
-- the SQL Server stand-in after schema.sql.
CREATE DATABASE BPMDB
GO
USE BPMDB
GO
CREATE TABLE [BPMSysUsers] (
    [Account] varchar(200) NULL,
    [Office] nvarchar(400) NULL
)
GO
