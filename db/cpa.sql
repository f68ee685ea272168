-- The personnel database (catalog CPA) that 017 reads an employee's card number from, by identity
-- number, through the connection SqlDbConnStr_CPA. Loaded by the SQL Server stand-in after schema.sql.
CREATE DATABASE CPA
GO
USE CPA
GO
CREATE TABLE [CPAPE05M] (
    [PECARD] varchar(200) NULL,
    [PEIDNO] varchar(200) NULL
)
GO
