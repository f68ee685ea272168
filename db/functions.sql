-- The SQL functions (dbo.fn_*) that the parts' SQL calls, in T-SQL, written from their callers.
-- Loaded by the SQL Server stand-in after schema.sql.
USE Budget
GO
