-- The salary database (catalog Salary) that 017 reads an employee's job class and hire kind from,
-- through the connection SqlDbConnStr_Salary. Loaded by the SQL Server stand-in after schema.sql.
CREATE DATABASE Salary
GO
USE Salary
GO
CREATE TABLE [VZClass] (
    [classname] nvarchar(400) NULL,
    [classno] varchar(200) NULL
)
GO
CREATE TABLE [VZHireType] (
    [hirename] nvarchar(400) NULL,
    [hireno] varchar(200) NULL
)
GO
CREATE TABLE [ZEmpCd] (
    [EmpCd] varchar(200) NULL,
    [classno] varchar(200) NULL,
    [empID] varchar(200) NULL,
    [empName] nvarchar(400) NULL,
    [hireno] varchar(200) NULL
)
GO
