-- The SQL functions (dbo.fn_*) that the parts' SQL calls, in T-SQL, written from their callers.
-- Loaded by the SQL Server stand-in after schema.sql.
USE Budget
GO
-- A Gregorian date as the ROC date "yyy/MM/dd" (year - 1911, three digits), as the application's
-- own WDateToCDate gives it; e.g. 2024-03-05 gives 113/03/05. NULL stays NULL.
CREATE FUNCTION dbo.WDateToCDate (@parDate datetime)
RETURNS varchar(10)
AS
BEGIN
    RETURN RIGHT('000' + CONVERT(varchar(4), YEAR(@parDate) - 1911), 3) + '/'
        + RIGHT('0' + CONVERT(varchar(2), MONTH(@parDate)), 2) + '/'
        + RIGHT('0' + CONVERT(varchar(2), DAY(@parDate)), 2)
END
GO
